' Wraps SmartInspect logging in one class. Each instance writes to its own session, or to the
' shared default session when it has none, and most titles and messages pass through
' ToSecureLogString, which masks values after pwd= and password=. EnterMethod pushes a timed
' MethodCallInfo onto a stack that is kept per managed thread and shared by all instances; the
' LeaveMethod family pops it to report the name, an optional result and the elapsed time. SOAP
' payloads are either logged at once or collected in a buffer that SOAPbufferWrite2Log flushes as
' one XML entry. The default session must exist, created by constructing with an empty name,
' before any instance without its own session logs.
Imports System.IO

''' <summary>
''' Records one entered method: the label given to EnterMethod and a stopwatch started at
''' construction, so the measured time runs from the push until leaveMethodInternal pops and stops
''' it.
''' </summary>
Public Class MethodCallInfo
    Private _MethodName As String
    Private _stopWatch As System.Diagnostics.Stopwatch

    Property MethodName As String
        Get
            Return _MethodName
        End Get
        Set(ByVal value As String)
            _MethodName = value
        End Set
    End Property

    ReadOnly Property StopWatch As System.Diagnostics.Stopwatch
        Get
            Return _stopWatch
        End Get
    End Property

    Sub New(methodName As String)
        Me.MethodName = methodName
        _stopWatch = System.Diagnostics.Stopwatch.StartNew()
    End Sub
End Class

Public Class AdvancedLogger
    ''' <summary>
    ''' When False, WriteSOAPout stops logging payloads directly and appends them to SOAPbuffer
    ''' instead, provided buffering is on; WriteSOAPin_Enabled does the same for incoming payloads.
    ''' </summary>
    Public WriteSOAPout_Enabled As Boolean = True
    Public WriteSOAPin_Enabled As Boolean = True
    Dim SOAPbuffer_Enabled As Boolean = True
    ''' <summary>
    ''' Per-instance collector for SOAP traffic that was not logged directly; 20000 is only the
    ''' initial capacity, and the builder is replaced, not cleared, on flush or clear.
    ''' </summary>
    Dim SOAPbuffer As New Text.StringBuilder(20000)

    Public Info_Enabled As Boolean = True
    ''' <summary>
    ''' Session of the default log; every instance whose currentSession is Nothing routes its output
    ''' here, so it is built once by the empty-name constructor and reused afterwards.
    ''' </summary>
    Public Shared main As Gurock.SmartInspect.Session = Nothing
    Public Shared mainApplication As Gurock.SmartInspect.SmartInspect = Nothing
    Public Inspector As Gurock.SmartInspect.SmartInspect = Nothing
    Public currentSession As Gurock.SmartInspect.Session = Nothing
    Public currentSessionID As Integer = -1

    Public ApplicationName As String = ""
    Dim _EnableLogger As Boolean = True


    Sub New(ByVal _ApplicationName As String)
        Dim filestring As String
        ' An empty name selects the shared default log instead of a per-application log file.
        Dim bolMainLog As Boolean = (_ApplicationName = "")
        Dim logfolder As String = DebuggerMode.GetLogLocalPath()

        If (Not System.IO.Directory.Exists(logfolder)) Then System.IO.Directory.CreateDirectory(logfolder)

        If bolMainLog = False Then
            Me.ApplicationName = _ApplicationName
            Dim logPath As String = Path.Combine(logfolder, "log_" + ApplicationName + ".sil")
            ' Two connections: a file that is appended to, rotated daily and kept to at most 40
            ' parts, plus a pipe with reconnect enabled, both at verbose level.
            filestring = "file(append=""true"", filename=""" + logPath + """, maxparts=""40"", maxsize=""5000"", rotate=""daily"", buffer=""0"", level=""verbose""), pipe(level=""verbose"", reconnect=""true"", reconnect.interval=""15"", backlog.enabled=""false"",async.enabled=""false"")"

            If (Not Inspector Is Nothing) Then
                Inspector.Dispose()
            End If

            Inspector = New Gurock.SmartInspect.SmartInspect(ApplicationName)
            Inspector.Connections = filestring
            Inspector.Enabled = True
            Inspector.Level = Gurock.SmartInspect.Level.Debug
            Inspector.DefaultLevel = Gurock.SmartInspect.Level.Verbose
            currentSession = Inspector.AddSession("Main")
        Else
            ' Only the first empty-name construction builds the default log; later ones leave
            ' currentSession Nothing and reuse main.
            If (main Is Nothing) Then
                currentSession = Nothing
                mainApplication = New Gurock.SmartInspect.SmartInspect("Default")

                Dim filePath As String = Path.Combine(logfolder, "log_Default.sil")
                filestring = "file(append=""true"", filename=""" + filePath + """, maxparts=""40"", maxsize=""5000"", rotate=""daily"", buffer=""0"", level=""verbose""), pipe(level=""verbose"", reconnect=""true"", reconnect.interval=""15"", backlog.enabled=""false"",async.enabled=""false"")"
                mainApplication.Connections = filestring
                mainApplication.Enabled = True
                mainApplication.Level = Gurock.SmartInspect.Level.Debug
                mainApplication.DefaultLevel = Gurock.SmartInspect.Level.Verbose
                main = mainApplication.AddSession("Default")

            End If
        End If

    End Sub

    ''' <summary>
    ''' Same setup as the named constructor, but the caller chooses the full file path and no folder
    ''' is created here.
    ''' </summary>
    Sub New(ByVal appName As String, ByVal filePath As String)
        Dim filestring As String
        Me.ApplicationName = appName

        filestring = "file(append=""true"", filename=""" + filePath + """, maxparts=""40"", maxsize=""5000"", rotate=""daily"", buffer=""0"", level=""verbose""), pipe(level=""verbose"", reconnect=""true"", reconnect.interval=""15"", backlog.enabled=""false"",async.enabled=""false"")"

        If (Not Inspector Is Nothing) Then
            Inspector.Dispose()
        End If

        Inspector = New Gurock.SmartInspect.SmartInspect(ApplicationName)
        Inspector.Connections = filestring
        Inspector.Enabled = True
        Inspector.Level = Gurock.SmartInspect.Level.Debug
        Inspector.DefaultLevel = Gurock.SmartInspect.Level.Verbose
        currentSession = Inspector.AddSession("Main")

    End Sub

    ''' <summary>
    ''' Attaches a new named session to an existing SmartInspect instead of creating one, and tints
    ''' it from a fixed nine-colour palette; enablelogger only matters for sessions whose name
    ''' starts with Console (see IsLoggerEnabled).
    ''' </summary>
    Sub New(ByVal existingSI As Gurock.SmartInspect.SmartInspect, ByVal sessionName As String, Optional ByVal color As Integer = 0, Optional ByVal enablelogger As Boolean = True)
        Inspector = existingSI
        currentSession = Inspector.AddSession(sessionName)

        Dim colors() As System.Drawing.Color = {System.Drawing.Color.Aqua, System.Drawing.Color.Azure, System.Drawing.Color.Beige, System.Drawing.Color.Bisque, System.Drawing.Color.Blue, System.Drawing.Color.Coral, System.Drawing.Color.LightGreen, System.Drawing.Color.Thistle, System.Drawing.Color.PaleTurquoise}
        currentSessionID += 1
        currentSessionID = currentSessionID Mod 100000
        ' Mod keeps non-negative inputs inside the palette, e.g. color 10 gives 10 Mod 9 = 1,
        ' which is Azure.
        Dim farbindex As Integer = color Mod colors.Length
        Dim farbe As System.Drawing.Color = colors(farbindex)
        currentSession.Color = farbe
        currentSession.Level = Gurock.SmartInspect.Level.Debug
        _EnableLogger = enablelogger

    End Sub
    ''' <summary>
    ''' Disposes whatever Inspector holds; after the sharing constructor, that is the caller's
    ''' instance, so it is disposed for every session attached to it.
    ''' </summary>
    Public Sub Dispose()
        If (Not Inspector Is Nothing) Then Inspector.Dispose()
    End Sub

    Public Sub Write(ByVal str As String)
        If (Not IsLoggerEnabled()) Then Return
        LogString(str)
    End Sub

    ''' <summary>
    ''' Only writes when a debugger is attached, so in normal runs these Debug calls produce
    ''' nothing.
    ''' </summary>
    Sub Debug(ByVal str As String)
        If System.Diagnostics.Debugger.IsAttached Then
            Me.Write("Debug : " & str)
        End If
    End Sub

    ''' <summary>
    ''' Pushes only under a debugger; pair it with DebugLeaveMethod so that the push and the pop
    ''' happen under the same condition and the thread's stack stays in step.
    ''' </summary>
    Sub DebugEnterMethod(ByVal MethodStr As String)
        If System.Diagnostics.Debugger.IsAttached Then
            EnterMethod(MethodStr)
        End If
    End Sub

    Sub DebugLeaveMethod(ByVal success As Boolean)
        If System.Diagnostics.Debugger.IsAttached Then
            LeaveMethod(success)
        End If
    End Sub

    ''' <summary>
    ''' A MethodStr other than notset replaces the popped name in the leave text; the popped entry's
    ''' stopwatch still supplies the time.
    ''' </summary>
    Sub DebugLeaveMethod(Optional ByVal MethodStr As String = "notset")
        If System.Diagnostics.Debugger.IsAttached Then
            leaveMethodInternal(methodStr:=MethodStr)
        End If
    End Sub

    Public Sub DeleteLogFile()
    End Sub

    ''' <summary>
    ''' Writes the exception, its stack trace as a separate message and, if given, the attempted
    ''' method; neither IsLoggerEnabled nor ToSecureLogString is applied here.
    ''' </summary>
    Public Sub LogException(ByVal ex As System.Exception, Optional ByVal MethodStr As String = "notset")
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogException(ex)
            AdvancedLogger.main.LogMessage(ex.StackTrace)
            If MethodStr <> "notset" Then
                AdvancedLogger.main.LogMessage("attempting: " & MethodStr)
            End If
        Else
            Me.currentSession.LogException(ex)
            Me.currentSession.LogMessage(ex.StackTrace)
            If MethodStr <> "notset" Then
                Me.currentSession.LogMessage("attempting: " & MethodStr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keyed by ManagedThreadId and shared by all instances, so nested Enter and Leave calls from
    ''' different loggers on one thread pair up on one stack, while other threads keep separate
    ''' stacks.
    ''' </summary>
    Private Shared _threadSafeMethodStacks As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Stack(Of MethodCallInfo))

    Public ReadOnly Property CurrentMethodStack() As Stack(Of MethodCallInfo)
        Get
            Dim threadId = Threading.Thread.CurrentThread.ManagedThreadId
            ' GetOrAdd builds a new Stack on every call, but only the first one for a thread is
            ' stored; later calls return the stored stack.
            Return _threadSafeMethodStacks.GetOrAdd(threadId, New Stack(Of MethodCallInfo))
        End Get
    End Property

    ''' <summary>
    ''' The stack keeps the raw label while the session receives the masked one; leaveMethodInternal
    ''' masks again when it builds the leave text.
    ''' </summary>
    Public Sub EnterMethod(ByVal methodStr As String)
        If (Not IsLoggerEnabled()) Then Return
        Me.CurrentMethodStack.Push(New MethodCallInfo(methodStr))
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.EnterMethod(ToSecureLogString(methodStr))
        Else
            Me.currentSession.EnterMethod(ToSecureLogString(methodStr))
        End If
    End Sub

    ''' <summary>
    ''' Builds one label, e.g. ("Load", "cust", "open", "1", "2") gives Load (1, 2) on {cust} with
    ''' {open}; an empty objectStr or stateStr drops its part, and the doubled braces in the format
    ''' produce literal braces.
    ''' </summary>
    Public Sub EnterMethod(methodStr As String, objectStr As String, stateStr As String, ParamArray arguments As String())
        Dim fullMethodStr = String.Format("{0} ({1})", methodStr, String.Join(", ", arguments))
        If (objectStr <> "") Then fullMethodStr = String.Format("{0} on {{{1}}}", fullMethodStr, objectStr)
        If (stateStr <> "") Then fullMethodStr = String.Format("{0} with {{{1}}}", fullMethodStr, stateStr)

        EnterMethod(fullMethodStr)
    End Sub

    ''' <summary>
    ''' Pops before the enabled check, so the stack stays balanced even when the leave line is
    ''' suppressed; the stopwatch is not read, so no elapsed time is shown, and the exception is
    ''' logged even for a disabled session.
    ''' </summary>
    Public Sub LogExceptionLeaveMethod(ByVal ex As System.Exception, Optional ByVal MethodStr As String = "notset")
        Dim methodName As String = "notset"
        ' An empty stack yields an empty name instead of an error.
        If CurrentMethodStack.Count = 0 Then
            methodName = ""
        Else
            methodName = CurrentMethodStack.Pop().MethodName
        End If

        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogException(ex)
            If (Not IsLoggerEnabled()) Then Return
            If MethodStr = "notset" Then
                AdvancedLogger.main.LeaveMethod(ToSecureLogString(methodName))
            Else
                AdvancedLogger.main.LeaveMethod(ToSecureLogString(MethodStr))
            End If
        Else
            Me.currentSession.LogException(ex)
            If (Not IsLoggerEnabled()) Then Return
            If MethodStr = "notset" Then
                currentSession.LeaveMethod(ToSecureLogString(methodName))
            Else
                currentSession.LeaveMethod(ToSecureLogString(MethodStr))
            End If
        End If
    End Sub

    Public Sub LeaveMethod()
        leaveMethodInternal()
    End Sub


    Public Sub LeaveMethod(ByVal success As Boolean)
        ' Appends the outcome to the popped name, e.g. Load => TRUE, followed by the time suffix.
        leaveMethodInternal(" => " + (If(success, "TRUE", "FALSE")))
    End Sub
    Public Sub LeaveMethod(ByVal success As Boolean, ByVal reason As String)
        leaveMethodInternal(" => " + (If(success, "TRUE", "FALSE")) & " (" & reason & ")")
    End Sub

    Public Sub LeaveMethod(ByVal returnValue As String)
        leaveMethodInternal(" => " + returnValue)
    End Sub

    ''' <summary>
    ''' Pops the thread's entry, stops its stopwatch and builds name + result + elapsed time, with a
    ''' methodStr other than notset replacing the popped name. Returning before the pop when
    ''' disabled matches EnterMethod, which does not push in that state.
    ''' </summary>
    Public Sub leaveMethodInternal(Optional resultMessage As String = "", Optional methodStr As String = "notset")

        If (Not IsLoggerEnabled()) Then Return
        Dim leaveText As String = ""

        Try
            Dim methodName As String = "notset"
            Dim stopWatch As Stopwatch = Nothing

            ' With an empty stack stopWatch stays Nothing, so the timing step throws and the catch
            ' appends the unavailable note to the text already built.
            If CurrentMethodStack.Count = 0 Then
                methodName = ""
            Else
                Dim callInfo = CurrentMethodStack.Pop()
                methodName = callInfo.MethodName
                stopWatch = callInfo.StopWatch
                stopWatch.Stop()
            End If

            If (methodStr = "notset") Then
                leaveText = methodName & resultMessage
            Else
                leaveText = methodStr & resultMessage
            End If

            ' Calls of 2 ms or more print whole milliseconds with group separators, such as
            ' " (1,234 ms)". Shorter calls print the elapsed milliseconds with four decimals.
            If stopWatch.ElapsedMilliseconds > 1 Then
                leaveText = leaveText + String.Format(" ({0:n0} ms)", stopWatch.ElapsedMilliseconds)
            Else
                leaveText = leaveText + String.Format(" ({0:f4} ms)", stopWatch.Elapsed.TotalMilliseconds)
            End If
        Catch ex As Exception
            leaveText += " (Elapsed time not available)"
        End Try

        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LeaveMethod(ToSecureLogString(leaveText))
        Else
            Me.currentSession.LeaveMethod(ToSecureLogString(leaveText))
        End If
    End Sub

    ''' <summary>
    ''' The error, fatal, warning and user-error writes skip the IsLoggerEnabled check, so they
    ''' still appear for disabled Console sessions.
    ''' </summary>
    Public Sub LogError(ByVal ErrorStr As String)
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogError(ToSecureLogString(ErrorStr))
        Else
            Me.currentSession.LogError(ToSecureLogString(ErrorStr))
        End If
    End Sub

    ''' <summary>
    ''' The text is written with LogDebug, so it carries debug level rather than error level.
    ''' </summary>
    Public Sub LogErrorUser(ByVal ErrorStr As String)
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogDebug(ToSecureLogString(ErrorStr))
        Else
            Me.currentSession.LogDebug(ToSecureLogString(ErrorStr))
        End If
    End Sub

    Public Sub LogFatal(ByVal FatalErrorStr As String)
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogFatal(ToSecureLogString(FatalErrorStr))
        Else
            Me.currentSession.LogFatal(ToSecureLogString(FatalErrorStr))
        End If
    End Sub

    ''' <summary>
    ''' Logs the error, then leaves through LeaveMethod, which pops the stack and adds the elapsed
    ''' time; that leave is still subject to IsLoggerEnabled.
    ''' </summary>
    Public Sub LogErrorLeaveMethod(ByVal ErrorStr As String)
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogError(ToSecureLogString(ErrorStr))
            Me.LeaveMethod()
        Else
            Me.currentSession.LogError(ToSecureLogString(ErrorStr))
            Me.LeaveMethod()
        End If
    End Sub

    Public Sub LogWarning(ByVal ErrorStr As String)
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogWarning(ToSecureLogString(ErrorStr))
        Else
            Me.currentSession.LogWarning(ToSecureLogString(ErrorStr))
        End If
    End Sub

    Public Sub LogAssert(ByVal condition As Boolean, ByVal ErrorStr As String)
        If (Not IsLoggerEnabled()) Then Return
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogAssert(condition, ToSecureLogString(ErrorStr))
        Else
            Me.currentSession.LogAssert(condition, ToSecureLogString(ErrorStr))
        End If
    End Sub

    ''' <summary>
    ''' The "! " prefix marks the message so it stands out among ordinary lines.
    ''' </summary>
    Public Sub LogStringAttention(ByVal msg As String)
        msg = "! " & msg
        Me.LogString(msg)
    End Sub

    ''' <summary>
    ''' Same as LogStringAttention, then closes the current method entry.
    ''' </summary>
    Public Sub LogStringAttentionLeave(ByVal msg As String)
        msg = "! " & msg
        Me.LogString(msg)
        Me.LeaveMethod()
    End Sub

    Public Sub LogString(ByVal msg As String)
        If (Not IsLoggerEnabled()) Then Return
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogMessage(ToSecureLogString(msg))
        Else
            Me.currentSession.LogMessage(ToSecureLogString(msg))
        End If
    End Sub

    ''' <summary>
    ''' Formatting happens before masking, so a credential inserted through the arguments is masked
    ''' as well.
    ''' </summary>
    Public Sub LogString(ByVal format As String, ByVal ParamArray objects() As Object)
        LogString(String.Format(format, objects))
    End Sub

    ''' <summary>
    ''' A Nothing object is replaced by the string Nothing, so the session always receives an object
    ''' to show.
    ''' </summary>
    Public Sub LogObject(ByVal msg As String, ByVal obj As Object)
        If (Not IsLoggerEnabled()) Then Return
        If (obj Is Nothing) Then
            obj = "Nothing"
        End If
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogObject(ToSecureLogString(msg), obj)
        Else
            Me.currentSession.LogObject(ToSecureLogString(msg), obj)
        End If
    End Sub

    Public Sub LogSeparator()
        If (Not IsLoggerEnabled()) Then Return
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogSeparator()
        Else
            Me.currentSession.LogSeparator()
        End If
    End Sub

    ''' <summary>
    ''' Only the title is masked; the XML body is passed to the session unchanged.
    ''' </summary>
    Public Sub LogXML(ByVal title As String, ByVal XMLString As String)
        If (Not IsLoggerEnabled()) Then Return
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogSource(ToSecureLogString(title), XMLString, Gurock.SmartInspect.SourceId.XML)
        Else
            Me.currentSession.LogSource(ToSecureLogString(title), XMLString, Gurock.SmartInspect.SourceId.XML)
        End If
    End Sub

    ''' <summary>
    ''' Shown with XML source highlighting whatever the data's format, and without the
    ''' IsLoggerEnabled check.
    ''' </summary>
    Public Sub LogData(data As String, message As String)

        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogSource(ToSecureLogString(message), data, Gurock.SmartInspect.SourceId.XML)
        Else
            Me.currentSession.LogSource(ToSecureLogString(message), data, Gurock.SmartInspect.SourceId.XML)
        End If
    End Sub

    ''' <summary>
    ''' Renders data through dumper, which defaults to the collection's own ToString, and logs it
    ''' with its element count, e.g. Output: Orders(3). A failing dumper logs its exception and
    ''' shows the exception message as the data; Count enumerates data again after the dumper has
    ''' run.
    ''' </summary>
    Public Sub LogOutput(Of T)(data As IEnumerable(Of T), description As String, Optional dumper As Func(Of IEnumerable(Of T), String) = Nothing)
        Dim displayData = ""
        If dumper Is Nothing Then dumper = Function(x) x.ToString()

        Try
            If data IsNot Nothing Then
                displayData = dumper(data)
            Else
                displayData = "<null>"
            End If
        Catch ex As Exception
            displayData = "Error dumping data: " & ex.Message
            LogException(ex)
        End Try
        Dim displayCount = (If(data IsNot Nothing, data.Count.ToString(), "<null>"))
        Me.LogData(displayData, String.Format("Output: {0}({1})", description, displayCount))
    End Sub

    ''' <summary>
    ''' The URL is appended to the title without masking.
    ''' </summary>
    Public Sub LogSOAPout(ByVal XMLString As String, Optional ByVal URL As String = "")
        If (Not IsLoggerEnabled()) Then Return
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogSource("* SOAP -> " + URL, XMLString, Gurock.SmartInspect.SourceId.XML)
        Else
            Me.currentSession.LogSource("* SOAP -> " + URL, XMLString, Gurock.SmartInspect.SourceId.XML)
        End If
    End Sub

    Public Sub LogSOAPin(ByVal XMLString As String, Optional ByVal URL As String = "")
        If (Not IsLoggerEnabled()) Then Return
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.LogSource("* SOAP <- " + URL, XMLString, Gurock.SmartInspect.SourceId.XML)
        Else
            Me.currentSession.LogSource("* SOAP <- " + URL, XMLString, Gurock.SmartInspect.SourceId.XML)
        End If
    End Sub

    ''' <summary>
    ''' Parameter names whose values ToSecureLogString masks; matching ignores case.
    ''' </summary>
    Private credentialFieldNames As New List(Of String)(New String() {"pwd", "password"})

    ''' <summary>
    ''' Direct logging takes priority; the payload is buffered only when direct output is off and
    ''' buffering is on, and with both off it is dropped.
    ''' </summary>
    Public Sub WriteSOAPout(ByVal str As String)
        If (Not IsLoggerEnabled()) Then Return
        If (Me.WriteSOAPout_Enabled = True) Then
            Me.LogSOAPout(str)
        End If
        If (Me.WriteSOAPout_Enabled = False And Me.SOAPbuffer_Enabled = True) Then
            SOAPbuffer.Append("++ SOAP OUT:" & vbCrLf & str & vbCrLf)
        End If
    End Sub

    Public Sub WriteSOAPin(ByVal str As String)
        If (Not IsLoggerEnabled()) Then Return
        If (Me.WriteSOAPin_Enabled = True) Then
            Me.LogSOAPin(str)
        End If
        If (Me.WriteSOAPin_Enabled = False And Me.SOAPbuffer_Enabled = True) Then
            SOAPbuffer.Append("++ SOAP IN:" & vbCrLf & str & vbCrLf)
        End If
    End Sub

    Public Sub SOAPbufferClear()
        ' Replaces the builder instead of clearing it, which restores the 20000 initial capacity.
        SOAPbuffer = New Text.StringBuilder(20000)
    End Sub

    Public Sub SOAPbufferEnable(ByVal onoff As Boolean)
        SOAPbuffer_Enabled = onoff
    End Sub

    ''' <summary>
    ''' Content longer than two characters is logged as one XML entry; the buffer is then reset
    ''' either way, so shorter content is discarded.
    ''' </summary>
    Public Sub SOAPbufferWrite2Log()
        If SOAPbuffer.Length > 2 Then LogXML("SOAP SOAPbuffer", SOAPbuffer.ToString)
        SOAPbuffer = New Text.StringBuilder(20000)
    End Sub

    ''' <summary>
    ''' Resets only the SmartInspect session's call stack; the thread stacks in
    ''' _threadSafeMethodStacks are left as they are.
    ''' </summary>
    Public Sub ResetCallStack()
        If (Me.currentSession Is Nothing) Then
            AdvancedLogger.main.ResetCallstack()
        Else
            Me.currentSession.ResetCallstack()
        End If
    End Sub


    ''' <summary>
    ''' On first use, registers ApplicationName as an event source with the log ApplicationName_Log,
    ''' writes the entry to the Windows event log and mirrors it into the session with the level in
    ''' the text, e.g. EventLog(Warning): msg.
    ''' </summary>
    Public Sub EventLog(ByVal msg As String, Optional ByVal level As EventLogEntryType = EventLogEntryType.Information)
        Dim eventLogInstance As New System.Diagnostics.EventLog()

        If Not System.Diagnostics.EventLog.SourceExists(Me.ApplicationName) Then
            System.Diagnostics.EventLog.CreateEventSource(Me.ApplicationName, Me.ApplicationName & "_Log")
        End If
        eventLogInstance.Source = Me.ApplicationName
        System.Diagnostics.EventLog.WriteEntry(Me.ApplicationName, msg, level)
        Me.LogString("EventLog" & "(" & level.ToString & ")" & ": " & msg)
    End Sub

    ''' <summary>
    ''' Static entry point for code without a logger: falls back to SiAuto.Main, the library's
    ''' default session; otherwise it goes through Write, which applies the enabled check and
    ''' masking.
    ''' </summary>
    Public Shared Sub LogShared(ByVal msg As String, ByVal functionName As String, Optional ByVal logger As AdvancedLogger = Nothing)
        If (logger Is Nothing) Then
            Gurock.SmartInspect.SiAuto.Main.LogMessage(functionName + ": " + msg)
        Else
            logger.Write(functionName + ": " + msg)
        End If
    End Sub

    ''' <summary>
    ''' Without a logger, the function name becomes the exception title on SiAuto.Main; with one, a
    ''' blank name is left out so that no attempting line is written.
    ''' </summary>
    Public Shared Sub LogSharedEx(ByVal ex As System.Exception, Optional ByVal functionName As String = "", Optional ByVal logger As AdvancedLogger = Nothing)
        If (logger Is Nothing) Then
            Gurock.SmartInspect.SiAuto.Main.LogException(functionName, ex)
        Else
            If (functionName.Trim() <> "") Then
                logger.LogException(ex, functionName)
            Else
                logger.LogException(ex)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns False only when a session exists, its name starts with Console (case-sensitive) and
    ''' _EnableLogger was turned off; every other case, including having no session, logs.
    ''' </summary>
    Private Function IsLoggerEnabled() As Boolean
        If Not Me.currentSession Is Nothing AndAlso Not Me.currentSession.Name Is Nothing _
        AndAlso Me.currentSession.Name.StartsWith("Console") AndAlso Not _EnableLogger Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Masks the values of the names in credentialFieldNames; blank input gives an empty string,
    ''' and any exception returns only its message in quotes instead of the raw text.
    ''' </summary>
    Private Function ToSecureLogString(logStrRaw As String) As String
        Dim finalLogStr As String

        Try
            Dim hideLoginParams As Func(Of String, String, Boolean, String) = Function(input, paramName, showInitial)
                                                                                  ' A case-insensitive substring test skips the regex
                                                                                  ' work for texts that do not mention the name.
                                                                                  If Not input.ToLower().Contains(paramName.ToLower()) Then Return input
                                                                                  ' Greedy (.*) makes the match land on the last name=
                                                                                  ' occurrence; the value runs until whitespace or a
                                                                                  ' semicolon.
                                                                                  Dim pattern = String.Format("^(.*){0}=([^\s;]+)[;|\s]*(.*)$", paramName)
                                                                                  Dim replacePattern = String.Format("{0}=$2", paramName)
                                                                                  Dim mask As Func(Of String, String) = Function(x)
                                                                                                                            Dim eqPos = paramName.Length
                                                                                                                            ' Keeps the name and =, then stars for the rest:
                                                                                                                            ' pwd=abc123 is 10 characters with eqPos 3, so
                                                                                                                            ' 10-3-1 = 6 stars give pwd=******; with
                                                                                                                            ' showInitial, the first value character stays
                                                                                                                            ' visible.
                                                                                                                            Return String.Format("{0}=", x.Substring(0, eqPos)) + If(showInitial, x.Substring(eqPos + 1, 1) + New String("*"c, x.Length - eqPos - 2), New String("*"c, x.Length - eqPos - 1))
                                                                                                                        End Function
                                                                                  Const opts = Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline

                                                                                  Dim credentialRegex = New Text.RegularExpressions.Regex(pattern, opts)
                                                                                  Dim hasMatch = credentialRegex.IsMatch(input)
                                                                                  ' Replacing the whole input with name=$2 leaves just
                                                                                  ' the credential, e.g. user=a;pwd=abc123;x=1 becomes
                                                                                  ' pwd=abc123.
                                                                                  Dim credential = credentialRegex.Replace(input, replacePattern)
                                                                                  If Not hasMatch Then Return input

                                                                                  ' The escaped credential is replaced
                                                                                  ' case-insensitively everywhere in the input, so
                                                                                  ' user=a;pwd=abc123;x=1 becomes
                                                                                  ' user=a;pwd=******;x=1; an uppercase PWD= comes out
                                                                                  ' as pwd= because the mask is built from paramName.
                                                                                  Return New Text.RegularExpressions.Regex(Text.RegularExpressions.Regex.Escape(credential), opts).Replace(input, mask(credential))
                                                                              End Function

            If String.IsNullOrWhiteSpace(logStrRaw) Then Return ""

            Dim result As String = logStrRaw

            ' replace password textes
            credentialFieldNames.ForEach(Sub(x)
                                             ' Names are applied in list order, each pass working
                                             ' on the output of the previous one.
                                             result = hideLoginParams(result, x, False)
                                         End Sub)

            finalLogStr = result

        Catch ex As Exception
            finalLogStr = String.Format("""{0}""", ex.Message)
        End Try

        Return finalLogStr
    End Function

End Class
