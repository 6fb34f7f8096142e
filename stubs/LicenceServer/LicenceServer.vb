' Stand-in for the licence server (lms-test.example in Debug builds), which can't be had here. It is
' an HTTP server on 127.0.0.1 that answers every licensing request that is POSTed to it with a
' LicensingResponse that refuses: Success False, the request's RequestType, ContractID and TicketID.
' It never grants, approves or reactivates anything. A GET gets a plain 200. Each request is kept,
' with its request line, headers and body, in Requests; a request whose target is a whole URL came
' through this server as a proxy.
'   mono LicenceServerStandIn.exe [port]     (default: 80)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports CoreL

Public Class ReceivedRequest
    Public Property Method As String
    ''' <summary>The request line's target: a path, or a whole URL when sent to a proxy.</summary>
    Public Property Target As String
    Public Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Body As String
End Class

Public Class LicenceServer
    Inherits LoopbackServer(Of ReceivedRequest)
    Implements IDisposable


    Public Sub New(ByVal port As Integer)
        MyBase.New(port)
    End Sub

    Public ReadOnly Property Requests As List(Of ReceivedRequest)
        Get
            Return Received
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub


    Protected Overrides Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim lines As String() = ReadHead(stream).Split({vbCrLf}, StringSplitOptions.None)
            Dim requestLine As String() = lines(0).Split(" "c)
            Dim request As New ReceivedRequest With {.Method = requestLine(0), .Target = requestLine(1)}
            For Each line As String In lines.Skip(1).Where(Function(l) l.Contains(":"))
                request.Headers(line.Substring(0, line.IndexOf(":"c)).Trim()) = line.Substring(line.IndexOf(":"c) + 1).Trim()
            Next
            If request.Headers.ContainsKey("Expect") Then WriteText(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            Dim body(If(request.Headers.ContainsKey("Content-Length"), CInt(request.Headers("Content-Length")), 0) - 1) As Byte
            Dim read As Integer = 0
            While read < body.Length
                Dim count As Integer = stream.Read(body, read, body.Length - read)
                If count = 0 Then Exit While
                read += count
            End While
            request.Body = Text.Encoding.UTF8.GetString(body, 0, read)
            Keep(request)

            If request.Method <> "POST" Then
                Respond(stream, "200 OK", "text/plain", "Licence server stand-in")
                Return
            End If
            Try
                Dim licensing As LicensingRequest = LicensingRequest.FromXml(request.Body)
                Dim refusal As New LicensingResponse With {.RequestType = licensing.RequestType, .Contract_ID = licensing.ContractID, .TicketID = licensing.TicketID}
                refusal.SetError("refused", "The licence server stand-in refuses every request.")
                Respond(stream, "200 OK", "application/xml", refusal.ToXml())
            Catch ex As InvalidOperationException
                Respond(stream, "400 Bad Request", "text/plain", "Not a licensing request: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The request line and headers, up to the blank line; the body is left in the stream.
    ''' </summary>
    Private Shared Function ReadHead(ByVal stream As Stream) As String
        Dim head As New List(Of Byte)
        While head.Count < 4 OrElse Not (head(head.Count - 4) = 13 AndAlso head(head.Count - 3) = 10 AndAlso head(head.Count - 2) = 13 AndAlso head(head.Count - 1) = 10)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit While
            head.Add(CByte(b))
        End While
        Return Text.Encoding.ASCII.GetString(head.ToArray())
    End Function

    Private Shared Sub Respond(ByVal stream As Stream, ByVal status As String, ByVal contentType As String, ByVal content As String)
        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(content)
        WriteText(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Type: " & contentType & "; charset=utf-8" & vbCrLf &
                          "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(body, 0, body.Length)
    End Sub

    Private Shared Sub WriteText(ByVal stream As Stream, ByVal head As String)
        Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(head)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 80)
        Dim server As New LicenceServer(port)
        server.Start()
        Console.WriteLine("Licence server stand-in on 127.0.0.1:{0}; it refuses every request.", port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
