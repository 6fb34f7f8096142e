' Stand-in for the Gurock SmartInspect logging library, which no registry here serves. It holds
' only the members that DAL's AdvancedLogger calls. Every entry becomes one text line, "time, level,
' session, title" separated by tabs, with any data on the lines after it, appended to the file that
' the file(filename="...") part of Connections names. Other protocols (pipe) are ignored.
Imports System.IO
Imports System.Text.RegularExpressions

Public Enum Level
    Debug
    Verbose
End Enum

Public Enum SourceId
    XML
End Enum

Public Class SmartInspect
    Private Shared ReadOnly fileLock As New Object
    Private _connections As String = ""
    Private _fileName As String = Nothing

    Public Property Enabled As Boolean
    ''' <summary>
    ''' Both levels here are only stored and never checked, so nothing is filtered by level; the
    ''' real library skips entries below the active level.
    ''' </summary>
    Public Property Level As Level
    Public Property DefaultLevel As Level

    Public Sub New(ByVal appName As String)
    End Sub

    ''' <summary>
    ''' A Connections string the stub cannot parse is silently ignored and leaves no file; the real
    ''' library rejects invalid connection strings.
    ''' </summary>
    Public Property Connections As String
        Get
            Return _connections
        End Get
        Set(ByVal value As String)
            _connections = value
            Dim file As Match = Regex.Match(value, "file\(([^)]*)\)")
            Dim name As Match = Regex.Match(file.Groups(1).Value, "filename=""([^""]*)""")
            _fileName = If(name.Success, name.Groups(1).Value, Nothing)
            If _fileName IsNot Nothing AndAlso file.Groups(1).Value.Contains("append=""false""") Then System.IO.File.Delete(_fileName)
        End Set
    End Property

    Public Function AddSession(ByVal name As String) As Session
        Return New Session(Me, name)
    End Function

    Friend Sub Write(ByVal levelName As String, ByVal sessionName As String, ByVal title As String, Optional ByVal data As String = Nothing)
        If Not Enabled OrElse _fileName Is Nothing Then Return
        Dim entry As String = String.Join(vbTab, Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), levelName, sessionName, title) & Environment.NewLine
        If data IsNot Nothing Then entry &= data & Environment.NewLine
        SyncLock fileLock
            File.AppendAllText(_fileName, entry)
        End SyncLock
    End Sub

    Public Sub Dispose()
        Enabled = False
    End Sub
End Class

Public Class Session
    Private ReadOnly _parent As SmartInspect
    Private ReadOnly _name As String

    Public Property Color As System.Drawing.Color
    Public Property Level As Level

    Friend Sub New(ByVal parent As SmartInspect, ByVal name As String)
        _parent = parent
        _name = name
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Private Sub Write(ByVal levelName As String, ByVal title As String, Optional ByVal data As String = Nothing)
        _parent.Write(levelName, _name, title, data)
    End Sub

    Private ReadOnly Property DefaultLevelName As String
        Get
            Return _parent.DefaultLevel.ToString()
        End Get
    End Property

    Public Sub LogMessage(ByVal title As String)
        Write("Message", title)
    End Sub

    Public Sub LogDebug(ByVal title As String)
        Write("Debug", title)
    End Sub

    Public Sub LogWarning(ByVal title As String)
        Write("Warning", title)
    End Sub

    Public Sub LogError(ByVal title As String)
        Write("Error", title)
    End Sub

    Public Sub LogFatal(ByVal title As String)
        Write("Fatal", title)
    End Sub

    ''' <summary>
    ''' Only the message is written, without the stack trace that the real library logs.
    ''' </summary>
    Public Sub LogException(ByVal ex As Exception)
        LogException(ex.GetType().FullName, ex)
    End Sub

    Public Sub LogException(ByVal title As String, ByVal ex As Exception)
        Write("Error", title & ": " & ex.Message)
    End Sub

    Public Sub LogAssert(ByVal condition As Boolean, ByVal title As String)
        If Not condition Then Write("Error", "Assertion failed: " & title)
    End Sub

    Public Sub EnterMethod(ByVal methodName As String)
        Write(DefaultLevelName, "Enter: " & methodName)
    End Sub

    Public Sub LeaveMethod(ByVal methodName As String)
        Write(DefaultLevelName, "Leave: " & methodName)
    End Sub

    Public Sub ResetCallstack()
        Write(DefaultLevelName, "Reset call stack")
    End Sub

    Public Sub LogSeparator()
        Write(DefaultLevelName, New String("-"c, 40))
    End Sub

    Public Sub LogObject(ByVal title As String, ByVal instance As Object)
        Write(DefaultLevelName, title, instance.ToString())
    End Sub

    Public Sub LogSource(ByVal title As String, ByVal source As String, ByVal id As SourceId)
        Write(DefaultLevelName, title & " [" & id.ToString() & "]", source)
    End Sub
End Class

''' <summary>
''' The library's default instance and session. It is disabled and has no connections, so what
''' goes to Main is written nowhere.
''' </summary>
Public NotInheritable Class SiAuto
    Private Shared ReadOnly Si As New SmartInspect("Auto")
    Public Shared ReadOnly Main As Session = Si.AddSession("Main")
End Class
