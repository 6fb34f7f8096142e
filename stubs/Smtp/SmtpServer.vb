' Stand-in for the SMTP server that SendEmail sends through (mail.sysavia.example, port 25). It
' listens on 127.0.0.1, answers what an SMTP client sends (EHLO/HELO, MAIL FROM, RCPT TO, DATA,
' RSET, NOOP, QUIT), offers no authentication or TLS, and keeps each message whole with its
' envelope: in Messages, and, when it was given a folder, as a file there.
'   mono SmtpStandIn.exe [folder] [port]     (defaults: mail, 25)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ReceivedMessage
    Public Property From As String
    Public Property Recipients As New List(Of String)
    ''' <summary>The message as the client sent it after DATA, headers and body.</summary>
    Public Property Data As String
End Class

Public Class SmtpServer
    Inherits LoopbackServer(Of ReceivedMessage)
    Private ReadOnly _folder As String

    Public Sub New(ByVal port As Integer, Optional ByVal folder As String = Nothing)
        MyBase.New(port)
        _folder = folder
    End Sub

    Public ReadOnly Property Messages As List(Of ReceivedMessage)
        Get
            Return Received
        End Get
    End Property

    Public Overrides Sub Start()
        If _folder IsNot Nothing Then Directory.CreateDirectory(_folder)
        MyBase.Start()
    End Sub


    Protected Overrides Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Text.Encoding.UTF8)
            Dim writer As New StreamWriter(stream, New Text.UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim message As New ReceivedMessage()
            writer.WriteLine("220 localhost SMTP stand-in")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Return
                Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                Select Case verb
                    Case "EHLO", "HELO"
                        writer.WriteLine("250 localhost")
                    Case "MAIL"
                        message = New ReceivedMessage() With {.From = Address(line)}
                        writer.WriteLine("250 OK")
                    ' Commands are accepted in any order. RCPT or DATA without MAIL still answer
                    ' 250 instead of the 503 "bad sequence" that SMTP requires.
                    Case "RCPT"
                        message.Recipients.Add(Address(line))
                        writer.WriteLine("250 OK")
                    Case "DATA"
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim data As New Text.StringBuilder()
                        line = reader.ReadLine()
                        While line IsNot Nothing AndAlso line <> "."
                            data.Append(If(line.StartsWith("."), line.Substring(1), line)).Append(vbCrLf)
                            line = reader.ReadLine()
                        End While
                        ' The message is not reset after DATA, so a second DATA without a new MAIL
                        ' stores the same recipients again.
                        message.Data = data.ToString()
                        Save(message)
                        writer.WriteLine("250 OK: queued")
                    Case "RSET"
                        message = New ReceivedMessage()
                        writer.WriteLine("250 OK")
                    Case "NOOP"
                        writer.WriteLine("250 OK")
                    Case "QUIT"
                        writer.WriteLine("221 Bye")
                        Return
                    Case Else
                        writer.WriteLine("502 Command not implemented")
                End Select
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' The address between the angle brackets of MAIL FROM:&lt;a&gt; or RCPT TO:&lt;a&gt;.
    ''' </summary>
    Private Shared Function Address(ByVal line As String) As String
        Dim open As Integer = line.IndexOf("<"c)
        Dim close As Integer = line.IndexOf(">"c, open + 1)
        If open < 0 OrElse close < 0 Then Return line.Substring(line.IndexOf(":"c) + 1).Trim()
        Return line.Substring(open + 1, close - open - 1)
    End Function

    Private Sub Save(ByVal message As ReceivedMessage)
        Dim count As Integer = Keep(message)
        If _folder IsNot Nothing Then
            File.WriteAllText(Path.Combine(_folder, String.Format("{0:yyyyMMdd-HHmmss}-{1}.eml", Date.Now, count)),
                              "X-Envelope-From: " & message.From & vbCrLf & "X-Envelope-To: " & String.Join(", ", message.Recipients) & vbCrLf & message.Data)
        End If
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim folder As String = If(args.Length > 0, args(0), "mail")
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 25)
        Dim server As New SmtpServer(port, folder)
        server.Start()
        Console.WriteLine("SMTP stand-in on 127.0.0.1:{0}; messages go to {1}", port, Path.GetFullPath(folder))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
