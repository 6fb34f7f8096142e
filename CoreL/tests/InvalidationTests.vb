Imports DAL
Imports LicenceServerStandIn
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Shares the machine collection with the other tests that write these registry keys and listen on
''' port 80, so they never run in parallel.
''' </summary>
<Collection("machine")>
Public Class InvalidationTests
    Implements IDisposable

    Private Const Product As String = "Report Tool"
    ''' <summary>
    ''' Both paths are seeded because GetLicensedHardware tries them in this order and reads the
    ''' first one that holds PRODUCTS.
    ''' </summary>
    Private Shared ReadOnly InstallsKeys As String() = {"SOFTWARE\Microsoft \Net\Installs", "SOFTWARE\Microsoft\Installs"}
    Private ReadOnly logger As New AdvancedLogger("invalidation")
    ''' <summary>
    ''' xunit makes a new instance for each test, so each test gets a fresh server on port 80 that
    ''' records every request it receives.
    ''' </summary>
    Private ReadOnly server As New LicenceServer(80)

    ''' <summary>
    ''' Seeds two entries for Product, on HID-A then HID-B, and between them one invalidated entry
    ''' for another product; hardware lookups by index follow this order.
    ''' </summary>
    Public Sub New()
        For Each path In InstallsKeys
            Registry.LocalMachine.CreateSubKey(path).SetValue("PRODUCTS",
                "[{""productGUID"":""Report Tool"",""isInvalidated"":false,""hid"":""HID-A""}," &
                "{""productGUID"":""Paging Announcer"",""isInvalidated"":true,""hid"":""HID-P""}," &
                "{""productGUID"":""Report Tool"",""isInvalidated"":false,""hid"":""HID-B""}]")
        Next
        server.Start()
    End Sub

    ''' <summary>
    ''' Passing False to DeleteSubKeyTree tolerates a key that a test has already removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
        For Each path In InstallsKeys
            Registry.LocalMachine.DeleteSubKeyTree(path, False)
        Next
    End Sub

    ''' <summary>
    ''' Parses each recorded body back into a LicensingRequest, so the tests compare fields rather
    ''' than raw XML.
    ''' </summary>
    Private Function Sent() As List(Of LicensingRequest)
        Return server.Requests.Select(Function(r) LicensingRequest.FromXml(r.Body)).ToList
    End Function

    <Fact>
    Public Sub LockInvalidateAsksTheServerUnlessAlreadyInvalidated()
        ' The server refuses, so Nothing comes back, and exactly one invalidate request naming
        ' Product is expected to have been sent.
        Assert.Null(LicensingServices.LockInvalidate(Product, logger))
        Assert.Equal(LicensingRequestType.invalidate, Sent().Single().RequestType)
        Assert.Equal(Product, Sent().Single().Product)

        ' Neither of the next two calls is expected to reach the server: the other product is
        ' marked invalidated, and the first Installs key is then deleted. Assert.Single confirms
        ' that only the first request went out.
        Assert.Null(LicensingServices.LockInvalidate("Paging Announcer", logger))
        Registry.LocalMachine.DeleteSubKeyTree(InstallsKeys(0))
        Assert.Null(LicensingServices.LockInvalidate(Product, logger))
        Assert.Single(server.Requests)
    End Sub

    <Fact>
    Public Sub ReleaseInvalidateReportsTheRefusal()
        Assert.False(LicensingServices.ReleaseInvalidate(Product, logger))
        ' ReleaseInvalidateAll sends no Product. Both requests are expected to carry "CoreL" in
        ' OwnerComment, the field LicensingClient_LMS fills with the package version.
        Assert.False(LicensingServices.ReleaseInvalidateAll(Nothing))
        Dim requests = Sent()
        Assert.All(requests, Sub(r) Assert.Equal(LicensingRequestType.reactivateRequest, r.RequestType))
        Assert.Equal({Product, Nothing}, requests.Select(Function(r) r.Product))
        Assert.All(requests, Sub(r) Assert.Equal("CoreL", r.OwnerComment))
    End Sub

    <Fact>
    Public Sub GenerateReactivationCodeAsksForAStoredCodeThenStores()
        ' Each GenerateReactivationCode overload is expected to send showLicenseStatus and then
        ' reactivateRequest, as HidStoreRateLimited and HidStore would. A refusing server yields
        ' "" or False.
        Assert.Equal("", LicensingServices.GenerateReactivationCode("HID-9", Product, logger))
        Dim lic As New license With {.hid = "HID-8", .productID = Product, .ticket = "T-8"}
        Assert.False(LicensingServices.GenerateReactivationCode(lic, logger))

        Dim requests = Sent()
        Assert.Equal(New LicensingRequestType() {LicensingRequestType.showLicenseStatus, LicensingRequestType.reactivateRequest, LicensingRequestType.showLicenseStatus, LicensingRequestType.reactivateRequest},
                     requests.Select(Function(r) r.RequestType).ToArray())
        ' The string overload's HID-9 goes on both of its requests before the licence's HID-8, and
        ' the licence's ticket reaches the last request.
        Assert.Equal({"HID-9", "HID-9", "HID-8", "HID-8"}, requests.Select(Function(r) r.HardwareID))
        Assert.Equal("T-8", requests.Last().TicketID)
        ' Every raw request, not only the parsed ones, is expected to name the product in its
        ' x-up-id header.
        Assert.All(server.Requests, Sub(r) Assert.Equal(Product, r.Headers("x-up-id")))
    End Sub

    <Fact>
    Public Sub GetLastLicensedHardwareIdReadsTheProductsHardware()
        ' Indexes 0 and 1 pick Product's two entries in seeding order and skip the other product's
        ' entry. Index 2 lies past them and must throw ArgumentOutOfRangeException.
        Assert.Equal("HID-A", LicensingServices.GetLastLicensedHardwareID(Product, 0))
        Assert.Equal("HID-B", LicensingServices.GetLastLicensedHardwareID(Product, 1))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() LicensingServices.GetLastLicensedHardwareID(Product, 2))
    End Sub
End Class
