Imports System.Configuration
Imports DAL
Imports Xunit

''' <summary>
''' The tests that use the database run one at a time, on a database file made new for the run.
''' </summary>
<CollectionDefinition("database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of Database)
End Class

Public Class Database
    Public Shared ReadOnly Logger As New AdvancedLogger("dbtests")

    Public Sub New()
        ' xunit's AppDomain has no entry assembly, and then Mono's settings provider doesn't read the
        ' applicationSettings of DAL.Tests.dll.config as a program's does: the value is put in place
        ' from there.
        Dim section = CType(ConfigurationManager.GetSection("applicationSettings/DAL.My.MySettings"), ClientSettingsSection)
        Dim settings = CType(Type.GetType("DAL.My.MySettings, DAL").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        settings("LicenseConnectionString1") = section.Settings.Get("LicenseConnectionString1").Value.ValueXml.InnerText
        IO.File.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "License.sdf"))
    End Sub

    Public Shared Function SavedContract(ByVal company As String, Optional ByVal product As String = "Report Tool") As contract
        Dim c As New contract
        c.Init()
        c.company = company
        c.product = product
        Assert.True(contract.SaveOrUpdate(c, Logger))
        Return c
    End Function

    Public Shared Function SavedApprover(ByVal contractID As Integer, ByVal first As String, ByVal last As String, ByVal email As String, ByVal password As String) As approver
        Dim a As New approver With {.fk_contract = contractID, .firstname = first, .lastname = last, .email = email,
                                    .password_md5 = Encryption.Encryption.MD5(password), .random_password = ""}
        a.Init()
        Assert.True(approver.SaveOrUpdate(a, Logger))
        Return a
    End Function

    Public Shared Function SavedLicense(ByVal contractID As Integer, ByVal first As String, ByVal last As String, Optional ByVal hid As String = "") As license
        Dim l As New license
        l.Init()
        l.fk_contracts = contractID
        l.owner_first = first
        l.owner_last = last
        l.owner_email = first.ToLower & "@" & last.ToLower & ".example"
        l.hid = hid
        Assert.True(license.SaveOrUpdate(l, Logger))
        Return l
    End Function
End Class
