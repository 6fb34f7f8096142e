Imports DAL
Imports Xunit

''' <summary>
''' Shares the "database" collection, so these tests run one at a time against the database file
''' that the fixture deletes when it starts.
''' </summary>
<Collection("database")>
Public Class ApproverLicenseTests
    Private ReadOnly logger As AdvancedLogger = Database.Logger

    <Fact>
    Public Sub ApproverIsSavedUpdatedFoundAndDeleted()
        Dim c = Database.SavedContract("Approver Co")
        Dim a = Database.SavedApprover(c.id, "Ann", "Lee", "ann", "pw")
        ' Description joins first and last name with a dot and puts the email in brackets; the
        ' helper was given "ann" as the email.
        Assert.Equal("Ann.Lee(ann)", a.Description)
        Assert.Equal("Approver id=" & a.id & " name=Ann Lee email=ann", a.ToString)

        a.email = "ann@approver.example"
        a.receivedcontractnotification = True
        Assert.True(approver.SaveOrUpdate(a, logger))
        Dim read = approver.GetByID(a.id)
        Assert.Equal("ann@approver.example", read.email)
        Assert.True(read.receivedcontractnotification)
        ' The contract was made just for this test, so exactly this one approver is expected under
        ' it.
        Assert.Equal({a.id}, approver.GetByContractID(c.id).Select(Function(x) x.id))

        Assert.True(approver.Delete(a.id, logger))
        Assert.Null(approver.GetByID(a.id))
        ' Deleting an id that no longer exists is still expected to report True.
        Assert.True(approver.Delete(a.id, logger))
    End Sub

    <Fact>
    Public Sub LicenseIsSavedFoundByTicketAndUpdatedKeepingItsTicket()
        Dim c = Database.SavedContract("License Co")
        Dim l = Database.SavedLicense(c.id, "Lou", "Reed", "HID-1")
        ' A license made by the helper carries a ticket of 32 lowercase hex digits, a different
        ' form from GenerateTicket's dashed uppercase groups.
        Assert.Matches("^[0-9a-f]{32}$", l.ticket)
        Assert.False(l.HasExpired)
        Dim ticket = l.ticket

        Dim changed = license.GetByID(l.id, logger)
        changed.ticket = "another ticket"
        changed.status = "Granted"
        changed.dateexpiry = Date.Now.AddDays(-1)
        ' The save is expected to keep the stored ticket: below, the old ticket still finds the
        ' row and the new value finds nothing.
        Assert.True(license.SaveOrUpdate(changed, logger))
        Assert.True(changed.HasExpired)

        Dim read = license.GetByTicket(ticket, logger)
        Assert.Equal(l.id, read.id)
        Assert.Equal("Granted", read.status)
        Assert.Null(license.GetByTicket("another ticket", logger))
        Assert.Contains(l.id, license.GetList().Select(Function(x) x.id))
        Assert.Contains(l.id, license.GetList(New SearchLicensesC, logger).Select(Function(x) x.id))
        ' Setting enabled with no other criteria is expected to match nothing, while a default
        ' search object returns this license.
        Assert.Empty(license.GetList(New SearchLicensesC With {.enabled = True}, logger))

        Assert.True(license.Delete(l.id, logger))
        Assert.Null(license.GetByID(l.id, logger))
    End Sub

    <Fact>
    Public Sub GenerateTicketGivesEightGroupsOfFourHexDigits()
        Dim ticket = license.GenerateTicket()
        Assert.Matches("^([0-9A-F]{4}-){7}[0-9A-F]{4}$", ticket)
        Assert.NotEqual(ticket, license.GenerateTicket())
    End Sub

    <Fact>
    Public Sub LicenseSearchMatchesEachFieldWithinTheContract()
        Dim c = Database.SavedContract("License Search Co")
        Dim a = Database.SavedLicense(c.id, "Ann", "Lee", "HID-AAA")
        Dim b = Database.SavedLicense(c.id, "Bob", "Ray", "HID-BBB")
        b.status = "Invalidated"
        b.owner_comment = "Spare laptop"
        license.SaveOrUpdate(b, logger)
        Dim elsewhere = Database.SavedLicense(Database.SavedContract("Elsewhere Co").id, "Ann", "Lee", "HID-AAA")

        ' Searches only within contract c and sorts the ids so they compare with ordered arrays;
        ' the license under the other contract has the same name and HID and must never show up.
        Dim search = Function(field As String, value As String) license.Search(c.id, field, value, logger).Select(Function(x) x.id).OrderBy(Function(x) x).ToList
        Assert.Equal({a.id}, search("HID", "hid-aaa"))
        Assert.Equal({b.id}, search("Status", "INVALID"))
        ' Owner Name matching is expected to ignore case and the surrounding spaces.
        Assert.Equal({a.id}, search("Owner Name", " ann lee "))
        Assert.Equal({b.id}, search("Owner Email", "bob@ray"))
        Assert.Equal({b.id}, search("Owner Comment", "laptop"))
        Assert.Equal({a.id, b.id}, search("(All)", "hid-"))
        Assert.Equal({b.id}, search("(All)", "spare"))
        Assert.Empty(search("Colour", "hid"))
    End Sub
End Class
