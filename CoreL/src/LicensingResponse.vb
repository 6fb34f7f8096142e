''' <summary>
''' Holds a licensing server reply parsed from XML: the result fields (Success, ResultCode,
''' ResultMessage), contract details, ticket, license status, raw license bytes and a reactivation
''' code. SetSuccess and SetError overwrite all three result fields together, so a reply built
''' locally looks like one from the server; LicensingClient uses SetError with code "error" for
''' transport failures. ToXml, FromXml and ToString work as in LicensingRequest.
''' </summary>
Public Class LicensingResponse
    Public RequestType As LicensingRequestType

    Public Success As Boolean
    Public ResultCode As String 'invalid, error, success
    Public ResultMessage As String

    Public Contract_ID As String
    Public Contract_Product As String
    Public Contract_LicenseType As String
    Public Contract_LicenseMax As Integer
    Public Contract_CUCM_IP As String

    Public Contract_Registered As String
    Public Contract_Maintenance As String
    Public Contract_Expiry As String

    Public Contract_Status As String
    Public Contract_Company As String
    Public Contract_Address1 As String
    Public Contract_Address2 As String
    Public Contract_Country As String
    Public Contract_EmailDomain As String
    Public Contract_Approvers As String

    Public TicketID As String
    Public LicenseStatus As String
    Public LicenseData As Byte()
    Public ReactivationCode As String

    Public Sub SetSuccess(ByVal code As String, Optional ByVal msg As String = "")
        Success = True
        ResultCode = code
        ResultMessage = msg
    End Sub

    Public Sub SetError(ByVal code As String, Optional ByVal msg As String = "")
        Success = False
        ResultCode = code
        ResultMessage = msg
    End Sub

    Public Function ToXml() As String
        Return XmlSerialize(Me)
    End Function

    Public Shared Function FromXml(ByVal xml As String) As LicensingResponse
        Return XmlParse(Of LicensingResponse)(xml)
    End Function

    Public Overrides Function ToString() As String
        Return ToXml()
    End Function

End Class
