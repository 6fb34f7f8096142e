Imports System.IO
Imports DAL
Imports Xunit

''' <summary>
''' Tests of AdvancedLogger that check entries by reading back the text file they land in; each
''' entry line is tab-separated, with the level, then the session name, then the title.
''' </summary>
Public Class LoggerTests

    ''' <summary>
    ''' Gives "t" plus the GUID's 32 hex digits without dashes, so each test's logger writes a log
    ''' file that no other test shares.
    ''' </summary>
    Friend Shared Function NewName() As String
        Return "t" & Guid.NewGuid.ToString("N")
    End Function

    Friend Shared Function LogOf(ByVal name As String) As String
        ' Reads the whole file on each call, so an assertion sees everything appended so far. The
        ' tests expect AdvancedLogger(name) to write log_<name>.sil under
        ' DebuggerMode.GetLogLocalPath().
        Return File.ReadAllText(Path.Combine(DebuggerMode.GetLogLocalPath(), "log_" & name & ".sil"))
    End Function

    <Fact>
    Public Sub NamedLoggerWritesTimedMethodsAndMasksCredentials()
        Dim name = NewName()
        Dim logger As New AdvancedLogger(name)
        logger.EnterMethod("Work")
        logger.LogString("connect user=a;pwd=secret;x")
        logger.LogError("Password=hunter2")
        logger.LeaveMethod(True)

        Dim log = LogOf(name)
        Assert.Contains(vbTab & "Main" & vbTab & "Enter: Work", log)
        ' The duration may use either "." or "," as the decimal separator, depending on the
        ' culture.
        Assert.Matches("Leave: Work => TRUE \(\d[\d.,]* ms\)", log)
        Assert.Contains("Message" & vbTab & "Main" & vbTab & "connect user=a;pwd=******;x", log)
        Assert.Contains("Error" & vbTab & "Main" & vbTab & "password=*******", log)
        Assert.DoesNotContain("secret", log)
        Assert.DoesNotContain("hunter2", log)
    End Sub

    <Fact>
    Public Sub LeaveWithoutEnterSaysElapsedTimeNotAvailable()
        Dim name = NewName()
        Dim logger As New AdvancedLogger(name)
        logger.LeaveMethod("done")
        Assert.Contains("Leave:  => done (Elapsed time not available)", LogOf(name))
    End Sub

    <Fact>
    Public Sub SoapBufferHoldsEntriesUntilFlushed()
        Dim name = NewName()
        Dim logger As New AdvancedLogger(name)
        logger.WriteSOAPout("<direct/>")
        logger.WriteSOAPout_Enabled = False
        logger.WriteSOAPin_Enabled = False
        logger.WriteSOAPout("<out/>")
        logger.WriteSOAPin("<in/>")
        Assert.Contains("* SOAP -> ", LogOf(name))
        Assert.DoesNotContain("<out/>", LogOf(name))

        logger.SOAPbufferWrite2Log()
        Dim log = LogOf(name)
        Assert.Contains("SOAP SOAPbuffer", log)
        Assert.Contains("++ SOAP OUT:" & vbCrLf & "<out/>", log)
        Assert.Contains("++ SOAP IN:" & vbCrLf & "<in/>", log)

        ' A second flush leaves the file unchanged, so the first flush emptied the buffer.
        logger.SOAPbufferWrite2Log()
        Assert.Equal(log, LogOf(name))
    End Sub

    <Fact>
    Public Sub EveryConstructionWritesToItsOwnPlace()
        Dim marker = NewName()
        Dim defaultLogger As New AdvancedLogger("")
        defaultLogger.LogWarning(marker)
        Assert.Contains("Warning" & vbTab & "Default" & vbTab & marker, LogOf("Default"))

        Dim filePath = Path.Combine(Path.GetTempPath(), marker & ".sil")
        Dim pathLogger As New AdvancedLogger("app", filePath)
        pathLogger.LogFatal("stop")
        Assert.Contains("Fatal" & vbTab & "Main" & vbTab & "stop", File.ReadAllText(filePath))

        ' The SmartInspect instance must be enabled and its Connections must name a file before
        ' the logger writes; otherwise nothing reaches the file.
        Dim si As New Gurock.SmartInspect.SmartInspect("shared")
        si.Connections = "file(filename=""" & filePath & """)"
        si.Enabled = True
        Dim sessionLogger As New AdvancedLogger(si, "Worker", 12)
        sessionLogger.Write("from worker")
        Assert.Contains(vbTab & "Worker" & vbTab & "from worker", File.ReadAllText(filePath))
    End Sub

    <Fact>
    Public Sub DisabledConsoleSessionWritesOnlyProblems()
        Dim filePath = Path.Combine(Path.GetTempPath(), NewName() & ".sil")
        Dim si As New Gurock.SmartInspect.SmartInspect("console")
        si.Connections = "file(filename=""" & filePath & """)"
        si.Enabled = True
        Dim logger As New AdvancedLogger(si, "Console", 0, False)
        logger.Write("quiet")
        logger.EnterMethod("quiet method")
        logger.LogObject("quiet object", 1)
        Assert.False(File.Exists(filePath))

        logger.LogError("loud")
        Assert.Contains("loud", File.ReadAllText(filePath))
        Assert.DoesNotContain("quiet", File.ReadAllText(filePath))
    End Sub

    <Fact>
    Public Sub EntryKindsReachTheLog()
        Dim name = NewName()
        Dim logger As New AdvancedLogger(name)
        logger.LogObject("obj", Nothing)
        logger.LogXML("xml title", "<x/>")
        logger.LogData("payload", "data title")
        logger.LogOutput(New Integer() {1, 2, 3}, "numbers", Function(x) String.Join("+", x))
        ' A Nothing sequence shows "<null>" both as the count in the title and as the body.
        logger.LogOutput(Of Integer)(Nothing, "none")
        ' The formatter divides 1 by 0. The error is caught and written as "Error dumping data: "
        ' instead of propagating.
        logger.LogOutput(New Integer() {1}, "broken", Function(x) CStr(1 \ (x.Count - 1)))
        logger.EventLog("event text", EventLogEntryType.Warning)
        AdvancedLogger.LogShared("shared text", "Fn", logger)
        AdvancedLogger.LogSharedEx(New InvalidOperationException("boom"), "FnEx", logger)
        ' With no logger passed, the call must not throw; nothing is asserted about where its text
        ' goes.
        AdvancedLogger.LogShared("nowhere", "Fn")
        logger.EnterMethod("Risky")
        ' Writes the exception and then closes the method opened on the line before, so both
        ' appear.
        logger.LogExceptionLeaveMethod(New ArgumentException("bad argument"))

        Dim log = LogOf(name)
        Assert.Contains("obj" & Environment.NewLine & "Nothing", log)
        Assert.Contains("xml title [XML]" & Environment.NewLine & "<x/>", log)
        Assert.Contains("data title [XML]" & Environment.NewLine & "payload", log)
        Assert.Contains("Output: numbers(3) [XML]" & Environment.NewLine & "1+2+3", log)
        Assert.Contains("Output: none(<null>) [XML]" & Environment.NewLine & "<null>", log)
        Assert.Contains("Output: broken(1) [XML]" & Environment.NewLine & "Error dumping data: ", log)
        Assert.Contains("EventLog(Warning): event text", log)
        Assert.Contains("Fn: shared text", log)
        Assert.Contains("System.InvalidOperationException: boom", log)
        Assert.Contains("attempting: FnEx", log)
        Assert.Contains("System.ArgumentException: bad argument" & Environment.NewLine, log)
        Assert.Contains(vbTab & "Leave: Risky" & Environment.NewLine, log)
    End Sub
End Class
