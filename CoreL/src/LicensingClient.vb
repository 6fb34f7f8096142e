Imports System.Net
Imports DAL

''' <summary>
''' Builds one LicensingRequest per licensing operation and sends it through LMS_Query, which
''' returns the parsed reply as a LicensingResponse. SetStatusContext must run before
''' GetContractDetails, LMS_Query or LMS_SimpleWebTest, because each of these reads LicStatus. Until
''' then LicStatus is Nothing and the read throws a NullReferenceException.
''' </summary>
Public Class LicensingClient

    ''' <summary>
    ''' Set once by the constructor. Every request goes to this exact URL, with no path appended.
    ''' </summary>
    Private LMS_BaseURL As String
    Private LicStatus As LicenseStatus
    ''' <summary>
    ''' Copied from the proxy settings only when SetStatusContext runs, so a later change to those
    ''' settings does not show up here.
    ''' </summary>
    Private _isViaProxy As Boolean

    Friend Sub New()
        getBaseURL()
    End Sub

    ''' <summary>
    ''' The DEBUG compile constant picks the endpoint: debug builds use the test server and release
    ''' builds use the HTTPS server.
    ''' </summary>
    Private Sub getBaseURL()
#If DEBUG Then
        LMS_BaseURL = "http://lms-test.example"
#Else
        LMS_BaseURL = "https://lms.example"
#End If
    End Sub

    ''' <summary>
    ''' The status stored here supplies the proxy for every HTTP call and the product that
    ''' GetContractDetails maps.
    ''' </summary>
    Friend Sub SetStatusContext(ByVal status As LicenseStatus)
        LicStatus = status
        _isViaProxy = LicStatus.sysavia.Proxy.HasProxy
    End Sub

    Public ReadOnly Property URL As String
        Get
            Return LMS_BaseURL
        End Get
    End Property

    Public ReadOnly Property IsViaProxy As Boolean
        Get
            Return _isViaProxy
        End Get
    End Property

    Public Function Test(ByVal logger As AdvancedLogger) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This overload carries owner details and sends a newOrder request. HardwareID is assigned
    ''' directly and again through SetHardwareID, and only the second call also sets
    ''' SysaviaRsaCapable.
    ''' </summary>
    Public Function RequestNewLicense(ByVal product As String, ByVal contractID As String, ByVal firstName As String, ByVal lastName As String, ByVal email As String, ByVal comment As String, ByVal hid As String, ByVal logger As AdvancedLogger) As LicensingResponse
        Dim request As New LicensingRequest
        request.Product = product
        request.ContractID = contractID
        request.OwnerFirstName = firstName
        request.OwnerLastName = lastName
        request.OwnerEmail = email
        request.OwnerComment = comment
        request.HardwareID = hid
        request.SetHardwareID(hid)
        request.IsAutoApproval = True
        request.RequestType = LicensingRequestType.newOrder

        Return LMS_Query(request, logger)
    End Function

    ''' <summary>
    ''' This overload carries approver credentials and the CUCM address instead of owner details,
    ''' with request type newOrderApprovedByCucmPro. The password goes into the sent body but is
    ''' blanked in the log by LMS_Query.
    ''' </summary>
    Public Function RequestNewLicense(ByVal product As String, ByVal contractID As String, ByVal cucmIP As String, ByVal approverEmail As String, ByVal approverPassword As String, ByVal hid As String, ByVal logger As AdvancedLogger) As LicensingResponse
        Dim request As New LicensingRequest
        request.Product = product
        request.ContractID = contractID
        request.ApproverEmail = approverEmail
        request.ApproverPassword = approverPassword
        request.CUCM_IP = cucmIP
        request.HardwareID = hid
        request.SetHardwareID(hid)
        request.IsAutoApproval = True
        request.RequestType = LicensingRequestType.newOrderApprovedByCucmPro

        Return LMS_Query(request, logger)
    End Function

    Public Function RequestLicenseInvalidation(ByVal logger As AdvancedLogger, Optional ByVal isManualResend As Boolean = False) As LicensingResponse
        Dim request As New LicensingRequest

        ' A manual resend is sent as invalidateResend, so the server can tell it apart from a
        ' first invalidation.
        request.RequestType = If(isManualResend, LicensingRequestType.invalidateResend, LicensingRequestType.invalidate)

        Return LMS_Query(request, logger)
    End Function

    Public Function RequestLicenseReactivation(ByVal logger As AdvancedLogger, Optional ByVal approverEmail As String = "", Optional ByVal approverPassword As String = "") As LicensingResponse
        Dim request As New LicensingRequest

        request.RequestType = LicensingRequestType.reactivateRequest

        Return LMS_Query(request, logger)
    End Function

    Public Function GetContractDetails(ByVal contractID As String, ByVal logger As AdvancedLogger, Optional ByVal approverEmail As String = "", Optional ByVal approverPassword As String = "", Optional ByVal hid As String = "") As LicensingResponse
        Dim request As New LicensingRequest
        request.ContractID = contractID
        ' The product comes from LicStatus through ProductMapping rather than from a parameter, so
        ' this call depends on SetStatusContext.
        request.Product = ProductMapping(LicStatus.Product)

        request.RequestType = LicensingRequestType.showContractDetails

        Return LMS_Query(request, logger)
    End Function

    Public Function GetLicenseStatusAndData(ByVal logger As AdvancedLogger) As LicensingResponse
        Dim request As New LicensingRequest

        request.RequestType = LicensingRequestType.showLicenseStatus

        Return LMS_Query(request, logger)
    End Function

    Public Function SubmitFeedback(ByVal comment As String, ByVal product As String, ByVal logger As AdvancedLogger) As LicensingResponse
        Dim request As New LicensingRequest

        request.RequestType = LicensingRequestType.feedback
        request.OwnerComment = comment

        Return LMS_Query(request, logger)
    End Function

    ''' <summary>
    ''' Serializes the request to XML, adds the product header, logs the call, POSTs it and turns
    ''' the reply into a LicensingResponse. A failure reported by sendRequest is returned as a
    ''' response with Success False and ResultCode "error" rather than thrown, so callers should
    ''' check Success.
    ''' </summary>
    Friend Function LMS_Query(ByVal request As LicensingRequest, ByVal logger As AdvancedLogger) As LicensingResponse
        ' The body is captured before the logging block runs, so blanking the password for the log
        ' does not change what is sent.
        Dim contentStr = request.ToXml()

        Dim headers As New Dictionary(Of String, String)
        ' Only the header value is sanitized; the log line below prints the raw product.
        headers.Add("x-up-id", StyleLib.JsonSaveSanitize(request.Product))

        If logger IsNot Nothing Then
            logger.EventLog("Sending License Request to LMS", EventLogEntryType.Information)
            logger.EventLog("Method: POST", EventLogEntryType.Information)
            logger.EventLog("URL: " + LMS_BaseURL, EventLogEntryType.Information)
            logger.EventLog("Headers: x-up-id1:" + request.Product, EventLogEntryType.Information)
            ' The password is set to Nothing only while the logged XML is produced and is restored
            ' afterwards. This keeps it out of the event log and hands the caller's request object
            ' back unchanged.
            Dim approverPassword = request.ApproverPassword
            request.ApproverPassword = Nothing
            logger.EventLog("Body: " + request.ToXml(), EventLogEntryType.Information)
            request.ApproverPassword = approverPassword
        End If

        ' The result carries a good value and a bad value. GoodValue holds the response body and
        ' BadValue holds the error text.
        Dim response = WebForms.sendRequest(LMS_BaseURL, contentStr, LicStatus.sysavia.Proxy, "application/xml", logger, headers, WebRequestMethods.Http.Post)

        If response.IsGood Then
            If logger IsNot Nothing Then
                logger.EventLog("Got the license Response back from LMS")
                logger.EventLog("Response: " + response.GoodValue)
            End If

            Return LicensingResponse.FromXml(response.GoodValue)

        Else
            If logger IsNot Nothing Then
                logger.EventLog("Response Error:" + response.BadValue)
            End If

            ' A locally built error reply has the same shape as a server error, which lets callers
            ' handle both cases the same way.
            Dim errorResponse As New LicensingResponse
            errorResponse.SetError("error", response.BadValue)
            Return errorResponse

        End If

    End Function


    ''' <summary>
    ''' Sends a GET with an empty body and no extra headers as a reachability probe. Any good
    ''' response counts as success. On failure, err receives the transport error text; on success,
    ''' err is left untouched.
    ''' </summary>
    Public Function LMS_SimpleWebTest(ByVal logger As AdvancedLogger, ByRef err As String) As Boolean
        Dim response = WebForms.sendRequest(LMS_BaseURL, "", LicStatus.sysavia.Proxy, "application/xml", logger, Nothing, WebRequestMethods.Http.Get)

        If Not response.IsGood Then
            err = response.BadValue
            Return False
        End If

        Return True

    End Function

End Class
