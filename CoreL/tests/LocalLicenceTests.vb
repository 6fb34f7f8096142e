Imports System.IO
Imports CoreR
Imports DAL
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Belongs to the machine collection because it writes HKLM keys and the ShadowHID value that the
''' other registry tests also touch.
''' </summary>
<Collection("machine")>
Public Class LocalLicenceTests
    Implements IDisposable

    Private Const Product As String = "LocalTestProduct"
    ''' <summary>
    ''' Concatenation gives SOFTWARE\MicrosoftLocalTestProduct\Contract, and Dispose deletes the
    ''' parent of that key by the same concatenation.
    ''' </summary>
    Private Const ContractKey As String = "SOFTWARE\Microsoft" & Product & "\Contract"
    Private Const InstallsKey As String = "SOFTWARE\Microsoft \Net\Installs"
    Private Const ProductKey As String = "SOFTWARE\Microsoft \Net\Products\" & Product & "\Contract"
    Private ReadOnly logger As New AdvancedLogger("local-licence")

    ''' <summary>
    ''' The False arguments let cleanup run even when a test never created a key or value. With no
    ''' constructor, each test starts from whatever the previous Dispose left.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each path In {"SOFTWARE\Microsoft" & Product, InstallsKey, "SOFTWARE\Microsoft \Net\Products\" & Product}
            Registry.LocalMachine.DeleteSubKeyTree(path, False)
        Next
        ' CreateSubKey opens the Sysavia key, creating it if needed, so DeleteValue has a key to
        ' work on.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Sysavia").DeleteValue("ShadowHID", False)
    End Sub

    <Fact>
    Public Sub LicencesWithoutTheMakersSignatureAreRefused()
        Dim errorMsg As String = ""
        ' With no file name and no licence stored under the contract key, loading is expected to
        ' return Nothing with a generic message.
        Assert.Null(LicensingServices.LoadLicense(Product, "", logger, errorMsg))
        Assert.Equal("Unable to Load License", errorMsg)

        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".lic")
        ' Well-formed XML with a wrong signature fails in FromLicenseKey. LoadLicense is expected
        ' to pass on its "Bad license: " text, while LoadLicense_FirstTime replaces it with a
        ' fixed message.
        IO.File.WriteAllText(file, "<License><Terms><HardwareID>HID-1</HardwareID></Terms><Signature>AAAA</Signature></License>")
        Assert.Null(LicensingServices.LoadLicense(Product, file, logger, errorMsg))
        Assert.StartsWith("Bad license: ", errorMsg)
        Assert.Null(LicensingServices.LoadLicense_FirstTime(Product, file, logger, errorMsg))
        Assert.Equal("Bad license.", errorMsg)

        ' The same text stored as the contract key's license value must be refused the same way
        ' when no file is given, and a missing file must give a "Bad license: " message too.
        Registry.LocalMachine.CreateSubKey(ContractKey).SetValue("license", IO.File.ReadAllText(file))
        errorMsg = ""
        Assert.Null(LicensingServices.LoadLicense(Product, "", logger, errorMsg))
        Assert.StartsWith("Bad license: ", errorMsg)
        Assert.Null(LicensingServices.LoadLicense(Product, "/no/such.lic", logger, errorMsg))
        Assert.StartsWith("Bad license: ", errorMsg)
    End Sub

    <Fact>
    Public Sub TimeCheckRefusesAClockSetBackAndAnExpiredLicence()
        Dim reason As LicenseFailReason = LicenseFailReason.None
        Assert.True(LicensingServices.TimeCheck(Product, logger, reason))
        Dim installs = Registry.LocalMachine.CreateSubKey(InstallsKey)

        ' A LastRunTime one day ahead of now reads as a clock that has been set back, so the
        ' reason becomes TimeCheck.
        installs.SetValue("LastRunTime", Date.Now.AddDays(1).ToString())
        Assert.False(LicensingServices.TimeCheck(Product, logger, reason))
        Assert.Equal(StyleLib.failTimeCheck, reason)

        ' Yesterday's run with yesterday's expiry means the clock is fine but the licence has
        ' lapsed, so the reason is Expired.
        installs.SetValue("LastRunTime", Date.Now.AddDays(-1).ToString())
        installs.SetValue("ExpiresOn", Date.Now.AddDays(-1).ToString())
        reason = LicenseFailReason.None
        Assert.False(LicensingServices.AdvancedLicenseCheck(Product, Nothing, reason, "", logger))
        Assert.Equal(StyleLib.failExpired, reason)

        ' With expiry 30 days out the check passes and leaves reason at None. It also stamps
        ' LastRunTime with the current time, which later checks compare against.
        installs.SetValue("ExpiresOn", Date.Now.AddDays(30).ToString())
        reason = LicenseFailReason.None
        Assert.True(LicensingServices.TimeCheck(Product, logger, reason))
        Assert.Equal(LicenseFailReason.None, reason)
        Assert.InRange(CDate(installs.GetValue("LastRunTime")), Date.Now.AddMinutes(-1), Date.Now)

        ' Passing the time checks is not enough: AdvancedLicenseCheck is expected to fail until
        ' the product's Contract key exists under Products.
        Assert.False(LicensingServices.AdvancedLicenseCheck(Product, Nothing, reason, "", logger))
        Registry.LocalMachine.CreateSubKey(ProductKey)
        Assert.True(LicensingServices.AdvancedLicenseCheck(Product, Nothing, reason, "", logger))

        ' GenerateKeyPair is expected to stamp LastRunTime as well, recreating the value just
        ' deleted.
        installs.DeleteValue("LastRunTime")
        Assert.True(LicensingServices.GenerateKeyPair(logger))
        Assert.InRange(CDate(installs.GetValue("LastRunTime")), Date.Now.AddMinutes(-1), Date.Now)
    End Sub

    <Fact>
    Public Sub ShadowHardwareIdIsKeptEncryptedUntilRemoved()
        Dim isNew As Boolean = False
        ' With no stored shadow ID, one is made from the given hardware ID plus a suffix and
        ' flagged as new. The stored registry value must not show that hardware ID in plain text.
        Dim shadow = LicensingServices.GetShadowHardwareID(logger, "HID-S", isNew)
        Assert.True(isNew)
        Assert.StartsWith("HID-S-", shadow)
        Dim stored = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Sysavia").GetValue("ShadowHID"))
        Assert.DoesNotContain("HID-S", stored)

        ' Once a shadow ID is stored, it is returned whatever hardware ID is passed, and isNew
        ' becomes False.
        Assert.Equal(shadow, LicensingServices.GetShadowHardwareID(logger, "HID-OTHER", isNew))
        Assert.False(isNew)

        ' Copying the stored value into the contract key's id lets GetHID_License decode it back
        ' to the shadow ID, while an unknown product gives "".
        Registry.LocalMachine.CreateSubKey(ContractKey).SetValue("id", stored)
        Assert.Equal(shadow, LicensingServices.GetHID_License(Product, logger))
        Assert.Equal("", LicensingServices.GetHID_License("NoSuchProduct", logger))

        ' After removal a fresh shadow ID is generated, differing by its random suffix, and isNew
        ' is True again.
        LicensingServices.RemoveShadowHardwareID(logger)
        Assert.NotEqual(shadow, LicensingServices.GetShadowHardwareID(logger, "HID-S", isNew))
        Assert.True(isNew)
    End Sub

    <Fact>
    Public Sub HardwareIdAndTheCodesComparedWithIt()
        ' The hardware ID is expected to be 32 upper-case hex characters and to be the same on
        ' each call.
        Dim hid = LicensingServices.GetHID_Hardware(logger)
        Assert.Matches("^[0-9A-F]{32}$", hid)
        Assert.Equal(hid, LicensingServices.GetHID_Hardware(logger))
        ' A reactivation code must equal the hardware ID. A deactivation code is compared against
        ' the licence's hid or the given string, case-sensitively, as HID-X against hid-x shows.
        Assert.True(LicensingServices.ValidateReactivationCode(Product, hid, logger))
        Assert.False(LicensingServices.ValidateReactivationCode(Product, "HID-X", logger))
        Assert.True(LicensingServices.ValidateDeactivationCode(New license With {.hid = "HID-X"}, "HID-X", logger))
        Assert.False(LicensingServices.ValidateDeactivationCode("HID-X", "hid-x", logger))

        ' With machine-id moved away, GetHID fails only where /sys/block shows no disk serial. The
        ' wrapped exception must carry CommonMessage and the FileNotFoundException, and Finally
        ' puts the file back even when an assertion fails.
        File.Move("/etc/machine-id", "/etc/machine-id.moved")
        Try
            Dim ex = Assert.Throws(Of HIDReadFailureException)(Function() LicensingServices.GetHID_Hardware(logger))
            Assert.Equal(StyleLib.CommonMessage, ex.UserFriendlyMessage)
            Assert.IsType(Of FileNotFoundException)(ex.InnerException)
        Finally
            File.Move("/etc/machine-id.moved", "/etc/machine-id")
        End Try
    End Sub
End Class
