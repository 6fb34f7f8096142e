Imports System.IO
Imports System.Security.Cryptography
Imports CoreR
Imports Newtonsoft.Json

Public Module StyleLib
    Public ReadOnly CommonMessage As String = "The hardware ID of this computer could not be read."

    Public Const failTimeCheck As LicenseFailReason = LicenseFailReason.TimeCheck
    Public Const failExpired As LicenseFailReason = LicenseFailReason.Expired

    ''' <summary>
    ''' The text as a JSON string's content, non-ASCII characters escaped, so that it is safe in a
    ''' header; Nothing gives "".
    ''' </summary>
    Public Function JsonSaveSanitize(ByVal text As String) As String
        Dim quoted As String = JsonConvert.ToString(If(text, ""), """"c, StringEscapeHandling.EscapeNonAscii)
        Return quoted.Substring(1, quoted.Length - 2)
    End Function

    ''' <summary>
    ''' AES encryption with a key derived from the pass phrase; the result, in base 64, starts with
    ''' the random salt and IV that AESDecrypt reads back.
    ''' </summary>
    Public Function AESEncrypt(ByVal text As String, ByVal passPhrase As String) As String
        Dim salt(15) As Byte
        Using random As RandomNumberGenerator = RandomNumberGenerator.Create()
            random.GetBytes(salt)
        End Using
        Using aes As Aes = CreateAes(passPhrase, salt), output As New MemoryStream()
            output.Write(salt, 0, salt.Length)
            output.Write(aes.IV, 0, aes.IV.Length)
            Using crypto As New CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write)
                Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
                crypto.Write(bytes, 0, bytes.Length)
            End Using
            Return Convert.ToBase64String(output.ToArray())
        End Using
    End Function

    Public Function AESDecrypt(ByVal encrypted As String, ByVal passPhrase As String) As String
        Dim data As Byte() = Convert.FromBase64String(encrypted)
        Using aes As Aes = CreateAes(passPhrase, data.Take(16).ToArray())
            aes.IV = data.Skip(16).Take(16).ToArray()
            Using crypto As New CryptoStream(New MemoryStream(data, 32, data.Length - 32), aes.CreateDecryptor(), CryptoStreamMode.Read), reader As New StreamReader(crypto, System.Text.Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Private Function CreateAes(ByVal passPhrase As String, ByVal salt As Byte()) As Aes
        Dim aes As Aes = Aes.Create()
        Using derive As New Rfc2898DeriveBytes(passPhrase, salt, 10000)
            aes.Key = derive.GetBytes(32)
        End Using
        Return aes
    End Function

    ''' <summary>
    ''' The hardware licensed for the product, as JSON of CustomerProduct items: those of the PRODUCTS
    ''' value that the installer keeps in the Installs registry key.
    ''' </summary>
    Public Function GetLicensedHardware(ByVal product As String) As String
        For Each path As String In {"SOFTWARE\Microsoft \Net\Installs", "SOFTWARE\Microsoft\Installs"}
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(path, False)
                Dim products As String = If(key Is Nothing, Nothing, CStr(key.GetValue("PRODUCTS")))
                If products IsNot Nothing Then
                    Return JsonConvert.SerializeObject(JsonConvert.DeserializeObject(Of List(Of CustomerProduct))(products).Where(Function(p) p.productGUID = product))
                End If
            End Using
        Next
        Return "[]"
    End Function

    ''' <summary>
    ''' A new shadow hardware ID: the hardware ID with a random suffix.
    ''' </summary>
    Public Function GenerateNewShadowHID(ByVal hid As String) As String
        Return hid & "-" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function
End Module
