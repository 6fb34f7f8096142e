Imports Xunit

''' <summary>
''' Not in the machine collection, since it touches neither the registry nor a port, so it can run
''' alongside the other tests.
''' </summary>
Public Class MessageTests

    <Fact>
    Public Sub RequestComesBackFromXmlWithItsFields()
        ' The password holds & and < so the round trip proves XML escaping. OwnerLastName is left
        ' unset to check that Nothing comes back as Nothing.
        Dim request As New LicensingRequest With {.RequestType = LicensingRequestType.newOrderApprovedByCucmPro, .ContractID = "120042",
            .Product = "Report Tool", .CUCM_IP = "10.0.0.1", .OwnerFirstName = "Ann", .OwnerEmail = "ann@x.example",
            .TicketID = "T-1", .IsAutoApproval = True, .ApproverPassword = "pw & <more>"}
        ' SetHardwareID is expected to fill HardwareID, and SysaviaRsaCapable to match the
        ' operating system's 64-bit flag.
        request.SetHardwareID("HID-42")
        Assert.Equal("HID-42", request.HardwareID)
        Assert.Equal(Environment.Is64BitOperatingSystem, request.SysaviaRsaCapable)

        Dim xml = request.ToXml()
        ' The test pins the enum as its name in the XML, so renaming a LicensingRequestType member
        ' changes what goes over the wire.
        Assert.Contains("<RequestType>newOrderApprovedByCucmPro</RequestType>", xml)
        Dim back = LicensingRequest.FromXml(xml)
        Assert.Equal(LicensingRequestType.newOrderApprovedByCucmPro, back.RequestType)
        Assert.Equal({"120042", "Report Tool", "10.0.0.1", "Ann", "ann@x.example", "T-1", "pw & <more>", "HID-42"},
                     {back.ContractID, back.Product, back.CUCM_IP, back.OwnerFirstName, back.OwnerEmail, back.TicketID, back.ApproverPassword, back.HardwareID})
        Assert.True(back.IsAutoApproval)
        Assert.Null(back.OwnerLastName)
        ' ToString is expected to give exactly the same XML as ToXml.
        Assert.Equal(xml, back.ToString())
    End Sub

    <Fact>
    Public Sub ResponseComesBackFromXmlWithItsOutcome()
        Dim response As New LicensingResponse With {.RequestType = LicensingRequestType.showLicenseStatus, .Contract_LicenseMax = 5,
            .TicketID = "T-2", .LicenseData = New Byte() {1, 2, 255}, .ReactivationCode = "RC"}
        ' SetSuccess takes the code first, then the message, and Success follows from it.
        response.SetSuccess("success", "granted")
        Assert.Equal({"success", "granted"}, {response.ResultCode, response.ResultMessage})

        Dim back = LicensingResponse.FromXml(response.ToXml())
        Assert.True(back.Success)
        Assert.Equal(LicensingRequestType.showLicenseStatus, back.RequestType)
        Assert.Equal({"success", "granted", "T-2", "RC"}, {back.ResultCode, back.ResultMessage, back.TicketID, back.ReactivationCode})
        Assert.Equal(5, back.Contract_LicenseMax)
        ' The LicenseData bytes, including 255, must survive the XML round trip unchanged.
        Assert.Equal(New Byte() {1, 2, 255}, back.LicenseData)

        ' SetError replaces the outcome with its code and an empty message, and Success must stay
        ' False after another round trip.
        back.SetError("invalid")
        Assert.False(back.Success)
        Assert.Equal({"invalid", ""}, {back.ResultCode, back.ResultMessage})
        Assert.False(LicensingResponse.FromXml(back.ToXml()).Success)
    End Sub

    <Fact>
    Public Sub XmlThatIsNotAMessageIsRefused()
        ' XML whose root is not a response is expected to throw InvalidOperationException or a
        ' subclass, which ThrowsAny accepts.
        Assert.ThrowsAny(Of InvalidOperationException)(Function() LicensingResponse.FromXml("<html>error page</html>"))
    End Sub
End Class
