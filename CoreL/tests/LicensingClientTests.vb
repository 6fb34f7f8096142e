Imports DAL
Imports LicenceServerStandIn
Imports Xunit

''' <summary>
''' The tests that use port 80 or the registry run one at a time.
''' </summary>
<CollectionDefinition("machine")>
Public Class MachineCollection
End Class

''' <summary>
''' Belongs to the machine collection because it binds ports 80 and 8080, so it runs apart from the
''' other port-80 tests.
''' </summary>
<Collection("machine")>
Public Class LicensingClientTests
    Private ReadOnly logger As New AdvancedLogger("licensing-client")

    ''' <summary>
    ''' The status gives the product in lower case, while the x-up-id checks below expect the
    ''' server's capitalised name. An empty proxy address leaves HasProxy False, so requests go
    ''' direct.
    ''' </summary>
    Private Shared Function NewClient(Optional ByVal proxy As String = "") As LicensingClient
        Dim client As New LicensingClient()
        Dim status As New LicenseStatus With {.Product = "report tool"}
        status.sysavia.Proxy.Address = proxy
        client.SetStatusContext(status)
        Return client
    End Function

    ''' <summary>
    ''' Parses the body of the most recent recorded request, so call it right after the request
    ''' under test.
    ''' </summary>
    Private Shared Function Sent(ByVal server As LicenceServer) As LicensingRequest
        Return LicensingRequest.FromXml(server.Requests.Last().Body)
    End Function

    <Fact>
    Public Sub EachRequestReachesTheServerAndComesBackRefused()
        ' Every call here gets a refused answer, so the assertions check the request type, the
        ' echoed contract ID and what was sent, not success.
        Using server As New LicenceServer(80)
            server.Start()
            Dim client = NewClient()
            Assert.Equal("http://lms-test.example", client.URL)
            Assert.False(client.IsViaProxy)

            ' The owner's first and last name, email, comment and hardware ID are expected to land
            ' in the matching request fields. A plain new order goes as auto-approval by POST,
            ' with the product header and an XML content type.
            Dim response = client.RequestNewLicense("Report Tool", "120007", "Ann", "Lee", "ann@x.example", "desk", "HID-1", logger)
            Assert.False(response.Success)
            Assert.Equal("refused", response.ResultCode)
            Assert.Equal(LicensingRequestType.newOrder, response.RequestType)
            Assert.Equal("120007", response.Contract_ID)
            Dim request = Sent(server)
            Assert.Equal({"Ann", "Lee", "ann@x.example", "desk", "HID-1"}, {request.OwnerFirstName, request.OwnerLastName, request.OwnerEmail, request.OwnerComment, request.HardwareID})
            Assert.True(request.IsAutoApproval)
            Assert.Equal("POST", server.Requests.Last().Method)
            Assert.Equal("Report Tool", server.Requests.Last().Headers("x-up-id"))
            Assert.StartsWith("application/xml", server.Requests.Last().Headers("Content-Type"))

            ' The six-argument overload's arguments after the contract ID are expected to become
            ' the CUCM address and the approver's email and password, and the order type switches
            ' to the approved variant.
            response = client.RequestNewLicense("Phone Control Tool", "120008", "10.0.0.9", "boss@x.example", "pw", "HID-2", logger)
            Assert.Equal(LicensingRequestType.newOrderApprovedByCucmPro, response.RequestType)
            request = Sent(server)
            Assert.Equal({"10.0.0.9", "boss@x.example", "pw"}, {request.CUCM_IP, request.ApproverEmail, request.ApproverPassword})

            ' The optional True flag turns invalidation into invalidateResend, and a status query
            ' is expected to work with a Nothing logger.
            Assert.Equal(LicensingRequestType.invalidate, client.RequestLicenseInvalidation(logger).RequestType)
            Assert.Equal(LicensingRequestType.invalidateResend, client.RequestLicenseInvalidation(logger, True).RequestType)
            Assert.Equal(LicensingRequestType.reactivateRequest, client.RequestLicenseReactivation(logger).RequestType)
            Assert.Equal(LicensingRequestType.showLicenseStatus, client.GetLicenseStatusAndData(Nothing).RequestType)

            ' Contract details are expected to echo the contract ID and to carry the client's
            ' product, since no product argument is given.
            response = client.GetContractDetails("120009", logger)
            Assert.Equal(LicensingRequestType.showContractDetails, response.RequestType)
            Assert.Equal("120009", response.Contract_ID)
            Assert.Equal("Report Tool", Sent(server).Product)

            response = client.SubmitFeedback("works well", "Report Tool", logger)
            Assert.Equal(LicensingRequestType.feedback, response.RequestType)
            Assert.Equal("works well", Sent(server).OwnerComment)
            ' With no proxy, each request line is expected to hold a path rather than an absolute
            ' http URL.
            Assert.All(server.Requests, Sub(r) Assert.False(r.Target.StartsWith("http")))

            Dim err As String = ""
            ' The connectivity test is expected to use GET and to leave err empty when it
            ' succeeds.
            Assert.True(client.LMS_SimpleWebTest(logger, err))
            Assert.Equal("GET", server.Requests.Last().Method)
            Assert.Equal("", err)
        End Using
    End Sub

    <Fact>
    Public Sub WithNoServerRequestsGiveErrorResponses()
        ' No server is started, so connecting fails. The failure is expected as False with a
        ' message in err, and as an error response rather than an exception.
        Dim client = NewClient()
        Dim err As String = ""
        Assert.False(client.LMS_SimpleWebTest(logger, err))
        Assert.NotEqual("", err)

        Dim response = client.GetLicenseStatusAndData(logger)
        Assert.False(response.Success)
        Assert.Equal("error", response.ResultCode)
        Assert.NotEmpty(response.ResultMessage)
    End Sub

    <Fact>
    Public Sub WithAProxyRequestsGoThroughIt()
        ' The server on 8080 acts as the proxy. It receives the request with the licence server's
        ' absolute URL as its target, the form that requests sent through a proxy take.
        Using proxy As New LicenceServer(8080)
            proxy.Start()
            Dim client = NewClient("http://127.0.0.1:8080")
            Assert.True(client.IsViaProxy)
            Dim response = client.SubmitFeedback("via proxy", "Report Tool", logger)
            Assert.Equal("refused", response.ResultCode)
            Assert.Equal("http://lms-test.example/", proxy.Requests.Single().Target)
        End Using
    End Sub
End Class
