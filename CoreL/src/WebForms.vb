Imports System.IO
Imports System.Net
Imports DAL

''' <summary>
''' The outcome of a request: the answer's body when it is good, else what went wrong.
''' </summary>
Public Class WebResult
    Public IsGood As Boolean
    Public GoodValue As String
    Public BadValue As String
End Class

Public Class WebForms
    ''' <summary>
    ''' Sends body to url with the given method, content type and headers, through the proxy when it
    ''' has one. A server that can't be reached, or that answers with an error status, gives a bad
    ''' result holding the error.
    ''' </summary>
    Public Shared Function sendRequest(ByVal url As String, ByVal body As String, ByVal proxy As ProxySettings, ByVal contentType As String, ByVal logger As AdvancedLogger, ByVal headers As Dictionary(Of String, String), ByVal method As String) As WebResult
        Try
            Dim request = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method
            request.ContentType = contentType
            If proxy IsNot Nothing AndAlso proxy.HasProxy Then
                request.Proxy = New WebProxy(proxy.Address) With {.Credentials = New NetworkCredential(proxy.User, proxy.Password)}
            End If
            If headers IsNot Nothing Then
                For Each header In headers
                    request.Headers.Add(header.Key, header.Value)
                Next
            End If
            If method <> WebRequestMethods.Http.Get Then
                Dim bytes = Text.Encoding.UTF8.GetBytes(If(body, ""))
                request.ContentLength = bytes.Length
                Using stream = request.GetRequestStream()
                    stream.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return New WebResult With {.IsGood = True, .GoodValue = reader.ReadToEnd()}
            End Using
        Catch ex As Exception
            If logger IsNot Nothing Then logger.LogError("WebForms.sendRequest(" & url & "): " & ex.Message)
            Return New WebResult With {.IsGood = False, .BadValue = ex.Message}
        End Try
    End Function
End Class
