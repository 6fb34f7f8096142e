Imports System.IO
Imports Newtonsoft.Json
Imports DAL

Namespace Global.CoreR

    Public Enum LicenseFailReason
        None
        TimeCheck
        Expired
    End Enum

    ''' <summary>
    ''' A product licensed on a machine, as the licensed hardware's JSON holds it.
    ''' </summary>
    Public Class CustomerProduct
        Public productGUID As String
        Public isInvalidated As Boolean
        Public hid As String
    End Class

    Public Class JsonResult(Of T)
        Public Data As T
    End Class

    Public Module Json
        Public Function JsonDeserilize(Of T)(ByVal json As String) As JsonResult(Of T)
            Return New JsonResult(Of T) With {.Data = JsonConvert.DeserializeObject(Of T)(json)}
        End Function
    End Module

    Public Class DiskInfo
        ''' <summary>
        ''' This machine's hardware ID: the MD5 of its first disk's serial number, or of its machine-id
        ''' where the disks show none. A failure to read either raises HIDReadFailureException.
        ''' </summary>
        Public Shared Function GetHID(ByVal logger As AdvancedLogger) As String
            Try
                Dim serial As String = Nothing
                If Directory.Exists("/sys/block") Then
                    serial = Directory.GetDirectories("/sys/block").Select(Function(d) Path.Combine(d, "device", "serial")).
                        Where(Function(f) File.Exists(f)).Select(Function(f) File.ReadAllText(f).Trim()).FirstOrDefault(Function(s) s <> "")
                End If
                If serial Is Nothing Then serial = File.ReadAllText("/etc/machine-id").Trim()
                If serial = "" Then Throw New InvalidDataException("The machine has no id.")
                Return Encryption.Encryption.MD5(serial).ToUpperInvariant()
            Catch ex As Exception
                If logger IsNot Nothing Then logger.LogException(ex, "DiskInfo.GetHID()")
                Throw New CoreL.HIDReadFailureException(ex)
            End Try
        End Function
    End Class

End Namespace
