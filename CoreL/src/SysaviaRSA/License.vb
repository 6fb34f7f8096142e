Imports System.IO
Imports System.Security.Cryptography

Namespace Global.SysaviaRSA

    ''' <summary>
    ''' The terms of a licence, as its file holds them:
    ''' &lt;License&gt;&lt;Terms&gt;&lt;HardwareID&gt;...&lt;/HardwareID&gt;...&lt;/Terms&gt;&lt;Signature&gt;base 64&lt;/Signature&gt;&lt;/License&gt;
    ''' </summary>
    Public Class LicenseTerms
        ''' <summary>
        ''' _contents keeps the licence text exactly as it was read, so ToFileContents can hand it
        ''' back unchanged, while _terms is the parsed Terms element the lookups read.
        ''' </summary>
        Private ReadOnly _contents As String
        Private ReadOnly _terms As XElement

        ''' <summary>
        ''' FromLicenseKey builds one once the signature check, and any hardware check, has passed.
        ''' </summary>
        Friend Sub New(ByVal contents As String, ByVal terms As XElement)
            _contents = contents
            _terms = terms
        End Sub

        ''' <summary>
        ''' CStr of an XElement gives its text, or Nothing when Terms has no HardwareID element.
        ''' </summary>
        Public Function HardwareID() As String
            Return CStr(_terms.Element("HardwareID"))
        End Function

        Public Function ToFileContents() As String
            Return _contents
        End Function
    End Class

    Public Class LicenseSettings
        Public SysaviaLicenseTerms As LicenseTerms
    End Class

    Public Module LicenseReader
        ''' <summary>
        ''' Only IOException is caught here, which covers a missing file or folder. Parse and
        ''' signature failures are turned into errorMsg inside FromLicenseKey.
        ''' </summary>
        Public Function FromFileName(ByVal fileName As String, ByVal hardwareID As String, ByRef errorMsg As String) As LicenseSettings
            Try
                Return FromLicenseKey(File.ReadAllText(fileName), hardwareID, errorMsg)
            Catch ex As IOException
                errorMsg = "Bad license: " & ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The licence's settings when its Terms carry the maker's signature (SHA-256 RSA, checked
        ''' with the public key of the resources) and, unless hardwareID is "", are for that hardware;
        ''' otherwise Nothing, and errorMsg says why.
        ''' </summary>
        Public Function FromLicenseKey(ByVal key As String, ByVal hardwareID As String, ByRef errorMsg As String) As LicenseSettings
            Try
                ' A key that isn't XML throws XmlException, which ends in the general catch as
                ' "Bad license: " plus its message.
                Dim license As XElement = XElement.Parse(key)
                ' Terms is Nothing when the element is absent, and the ToString call below then
                ' throws NullReferenceException, which is reported through the general catch.
                Dim terms As XElement = license.Element("Terms")
                Using rsa As New RSACryptoServiceProvider()
                    rsa.FromXmlString(CoreL.My.Resources.public_key)
                    ' The signature covers Terms serialized without indentation, so any change of
                    ' whitespace or attribute order inside Terms fails verification even when the
                    ' values are the same.
                    Dim signed As Byte() = Text.Encoding.UTF8.GetBytes(terms.ToString(SaveOptions.DisableFormatting))
                    ' A Signature that isn't valid base 64 throws FormatException and goes to the
                    ' general catch; a well-formed but wrong signature returns False here.
                    If Not rsa.VerifyData(signed, "SHA256", Convert.FromBase64String(CStr(license.Element("Signature")))) Then
                        errorMsg = "Bad license: its signature is not the maker's."
                        Return Nothing
                    End If
                End Using
                Dim result As New LicenseTerms(key, terms)
                ' VB compares Nothing as "", so either value skips the hardware match. For
                ' example, Terms with HID-1 checked against HID-2 is refused, while against "" it
                ' is accepted.
                If hardwareID <> "" AndAlso result.HardwareID() <> hardwareID Then
                    errorMsg = "Bad license: it is for other hardware."
                    Return Nothing
                End If
                Return New LicenseSettings With {.SysaviaLicenseTerms = result}
            Catch ex As System.Resources.MissingManifestResourceException
                errorMsg = "Bad license: the maker's public key, which checks its signature, is not here."
                Return Nothing
            Catch ex As Exception
                errorMsg = "Bad license: " & ex.Message
                Return Nothing
            End Try
        End Function
    End Module

End Namespace
