' Sends email over SMTP and offers small helpers for addresses. Send builds a MailMessage from
' recipient strings split on commas or semicolons, adds attachments from files or byte arrays, and
' delivers it through an SmtpClient. It reports failure through its Boolean result and the err
' text instead of throwing. SendAsync runs Send through a delegate's BeginInvoke, and
' DummyCallback ends that call and logs a failed result using the logger passed as the async
' state. Email2Name and IsEmailValid work only on address text, and SendMailAttachment carries one
' attachment's data into Send.
Imports System.Net
Imports System.Net.Mail
Imports System.Runtime.Remoting.Messaging
Imports System.Text.RegularExpressions

Public Class SendEmail
    Public Const ContentType_PDF As String = "application/pdf"
    Public Const ContentType_Binary As String = "application/octet-stream"

    Public Shared Function Email2Name(ByVal email As String, ByRef firstname As String, ByRef lastname As String, ByVal logger As AdvancedLogger) As Boolean
        firstname = ""
        lastname = ""
        Try

            If Not email.Contains(".") Or Not email.Contains("@") Then
                Return False
            End If

            Dim s As String = email.Substring(0, email.IndexOf("@"c)) 'take everything from email except domain: name@domain.com => name
            Dim sa As String() = s.Split("."c)
            If sa.Length = 2 Then
                firstname = StrConv(sa(0).ToLower.Trim, VbStrConv.ProperCase)
                lastname = StrConv(sa(1).ToLower.Trim, VbStrConv.ProperCase)
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            logger.LogException(ex, "Email2Name")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after sc.Send completes. Any exception, such as a malformed address, a
    ''' missing attachment file or an SMTP error, is caught, its message is put in err, and the
    ''' method returns False.
    ''' </summary>
    Public Shared Function Send(ByVal ToEmail As String, ByVal htmlMsg As String, ByVal subject As String, ByRef err As String, _
                            ByVal logger As AdvancedLogger, Optional ByVal CCemail As String = "", Optional ByVal BCCemail As String = "", _
                            Optional ByVal attachments As SendMailAttachment() = Nothing, Optional ByVal isHtml As Boolean = True) As Boolean
        Try
            logger.EnterMethod("SendEmail.Send: ToEmail=" & ToEmail & "; subject=" & subject)
            logger.Write("htmlMsg= " & htmlMsg)

            Dim fromEmailServer As MailServer

            fromEmailServer = New MailServer() With {.Host = "mail.sysavia.example", .User = "donotreply@sysavia.example", .Password = My.MySettings.Default.SmtpPassword, .Port = "25"}
            If fromEmailServer Is Nothing Then
                err = "MailServer not set in DB"
                logger.LogError(err)
                Return False
            Else
                logger.Write("Using Mailserver: Host=" & fromEmailServer.Host & "; User=" & fromEmailServer.User & "; Port=" & fromEmailServer.Port)
            End If

            Dim sFrom As New MailAddress(fromEmailServer.User, "Sysavia Licensing System")

            Dim sa As String() = ToEmail.Split(New Char() {","c, ";"c}) ' Example: john.smith@domain.com;jk@domain.com
            If sa(0).Trim = "" Then
                err = "No destination email given"
                logger.LogErrorLeaveMethod(err)
                Return False
            End If
            Dim sTo As New MailAddress(sa(0).Trim())
            Dim sMsg As New MailMessage(sFrom, sTo)

            For i As Integer = 1 To sa.Length - 1
                If sa(i).Trim <> "" Then 'skip the blank of a trailing or doubled separator
                    sMsg.To.Add(sa(i).Trim)
                End If
            Next

            ' The default "" splits into one empty element, which the loop skips. A null CCemail
            ' or BCCemail throws and ends in the Catch.
            Dim saCC As String() = CCemail.Split(New Char() {","c, ";"c})
            For i As Integer = 0 To saCC.Length - 1
                If saCC(i).Trim <> "" Then 'allow empty parameter
                    sMsg.CC.Add(saCC(i).Trim)
                End If
            Next


            Dim saBCC As String() = BCCemail.Split(New Char() {","c, ";"c})
            For i As Integer = 0 To saBCC.Length - 1
                If saBCC(i).Trim <> "" Then 'allow empty parameter
                    sMsg.Bcc.Add(saBCC(i).Trim)
                End If
            Next

            Dim bccmailuplinx As String = "licensingmonitor@sysavia.example"
            ' Every message also gets this fixed blind copy, added after the caller's BCC list.
            sMsg.Bcc.Add(bccmailuplinx)

            sMsg.Subject = subject
            sMsg.Body = htmlMsg
            sMsg.BodyEncoding = System.Text.Encoding.UTF8
            sMsg.IsBodyHtml = isHtml

            Dim sc As New SmtpClient()
            Dim sNetCr As New NetworkCredential(fromEmailServer.User, fromEmailServer.Password)

            sc.UseDefaultCredentials = False
            sc.Credentials = sNetCr
            sc.EnableSsl = fromEmailServer.SSL

            sc.Port = 25
            sc.Host = fromEmailServer.Host


            If Not attachments Is Nothing Then
                For Each a As SendMailAttachment In attachments
                    Dim att As System.Net.Mail.Attachment = Nothing

                    ' A file name takes precedence over Bytes. VB compares Nothing as equal to "",
                    ' so a null FileName falls through to Bytes. An entry with neither is logged
                    ' and skipped, so the other attachments are still sent.
                    If a.FileName <> "" Then
                        att = New Net.Mail.Attachment(a.FileName)
                    Else
                        If Not a.Bytes Is Nothing Then
                            att = New Net.Mail.Attachment(New System.IO.MemoryStream(a.Bytes), New System.Net.Mime.ContentType(a.ContentType))
                        Else
                            logger.LogError("Invalid attachment. FileName = nothing and Bytes = nothing.")
                            Continue For
                        End If
                    End If

                    ' For a byte-array attachment, this is the only name the recipient sees.
                    att.Name = a.Name
                    sMsg.Attachments.Add(att)
                Next
            End If

            sc.Send(sMsg)

            logger.Write("Email sent successfully")
            err = ""
            logger.LeaveMethod()
            Return True

        Catch ex As Exception
            err = ex.Message
            logger.LogExceptionLeaveMethod(ex, "notset")
            Return False
        End Try
    End Function

    Delegate Function SendMailDelegate(ByVal ToEmail As String, ByVal htmlMsg As String, ByVal subject As String, ByRef err As String, _
                    ByVal logger As AdvancedLogger, ByVal CCemail As String, ByVal BCCemail As String, _
                    ByVal attachments As SendMailAttachment(), ByVal isHtml As Boolean) As Boolean

    ''' <summary>
    ''' Returns at once without waiting for the send. The result of Send reaches the log only
    ''' through DummyCallback, which receives it via EndInvoke.
    ''' </summary>
    Public Shared Sub SendAsync(ByVal ToEmail As String, ByVal htmlMsg As String, ByVal subject As String, ByRef err As String, _
                            ByVal logger As AdvancedLogger, Optional ByVal CCemail As String = "", Optional ByVal BCCemail As String = "", _
                            Optional ByVal attachments As SendMailAttachment() = Nothing, Optional ByVal isHtml As Boolean = True)

        Dim Mail As New SendMailDelegate(AddressOf Send)

        logger.LogString("Send mail to: " & ToEmail & ", subject = " & subject)

        ' The logger is passed twice: once as Send's argument and once as the async state, so the
        ' callback can find it.
        Mail.BeginInvoke(ToEmail, htmlMsg, subject, err, logger, CCemail, BCCemail, attachments, isHtml, AddressOf DummyCallback, logger)
    End Sub


    'Callback that is notified when the asynchronous send has finished and logs a failed result
    Public Shared Sub DummyCallback(ByVal ar As IAsyncResult)
        Dim res As AsyncResult
        ' Delegate BeginInvoke returns a Remoting AsyncResult, which exposes the original delegate
        ' for the EndInvoke call. EndInvoke also copies Send's ByRef err text into the local err.
        res = CType(ar, AsyncResult)
        Dim logger As AdvancedLogger = CType(res.AsyncState, AdvancedLogger)

        Dim d As SendMailDelegate
        d = CType(res.AsyncDelegate, SendMailDelegate)
        Dim err As String = ""
        Dim bResult As Boolean = d.EndInvoke(err, res)

        If Not bResult Then logger.LogError("SendMail() failed. Error: " & err)
    End Sub


    Public Shared Function IsEmailValid(ByVal mail As String) As Boolean
        ' The pattern is anchored, so the whole of mail must be the address.
        Dim regex As New Regex("^\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$")
        Return regex.IsMatch(mail)
    End Function
End Class

''' <summary>
''' Give either FileName, a path read by Send, or Bytes. ContentType is used only for Bytes and
''' defaults to the binary type.
''' </summary>
Public Class SendMailAttachment
    Public Name As String
    Public FileName As String
    Public ContentType As String = SendEmail.ContentType_Binary
    Public Bytes As Byte()
End Class
