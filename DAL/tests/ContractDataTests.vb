Imports DAL
Imports Xunit

<Collection("database")>
Public Class ContractDataTests
    Private ReadOnly logger As AdvancedLogger = Database.Logger

    ''' <summary>
    ''' Reduces contracts to their ids so search results can be compared without relying on object
    ''' identity.
    ''' </summary>
    Private Shared Function Ids(ByVal contracts As List(Of contract)) As List(Of Integer)
        Return contracts.Select(Function(c) c.id).ToList
    End Function

    <Fact>
    Public Sub ContractIsInsertedUpdatedReadAndDeletedWithItsChildren()
        Dim c = Database.SavedContract("Insert Co")
        Assert.True(c.id > 0)
        c.company = "Updated Co"
        c.licmax = 7
        c.emailpurchaser = "buyer@x.example"
        Assert.True(contract.SaveOrUpdate(c, logger))

        Dim read = contract.GetByID(c.id)
        Assert.Equal("Updated Co", read.company)
        Assert.Equal(7, read.licmax)
        Assert.Equal("buyer@x.example", read.emailpurchaser)
        ' An expiry never set reads back as MaxDate, the value that ExpiryStr shows as Never.
        Assert.Equal(contract.MaxDate, read.dateexpiry)

        Dim a = Database.SavedApprover(c.id, "Del", "Approver", "del@x.example", "pw")
        Dim l = Database.SavedLicense(c.id, "Del", "Owner")
        Assert.Equal({l.id}, license.GetByContractID(c.id).Select(Function(x) x.id))
        Assert.Equal({a.id}, approver.GetByContractID(c.id).Select(Function(x) x.id))

        ' Deleting the contract is expected to remove its licenses and approvers too, as the empty
        ' lookups below check.
        Assert.True(contract.Delete(c.id, logger))
        Assert.Null(contract.GetByID(c.id))
        Assert.Empty(license.GetByContractID(c.id))
        Assert.Empty(approver.GetByContractID(c.id))
        ' Deleting an id that is already gone still reports True.
        Assert.True(contract.Delete(c.id, logger))
        ' A new contract gets a higher id than the deleted one, so ids are not reused.
        Assert.True(Database.SavedContract("After Delete Co").id > c.id)
    End Sub

    <Fact>
    Public Sub ContractLoadsItsLicensesApproversAndLogs()
        Dim c = Database.SavedContract("Children Co")
        Database.SavedApprover(c.id, "Kid", "One", "kid@x.example", "pw")
        Database.SavedLicense(c.id, "Kid", "Two")
        ' Separate data contexts are used, so the contract and its children below are loaded from
        ' the database and not from the cache of the context that wrote the log.
        Using dc As New DataClasses1DataContext()
            dc.logs.InsertOnSubmit(New log With {.fk_contracts = c.id, .time = Date.Now, .entry = "created"})
            dc.SubmitChanges()
        End Using
        Using dc As New DataClasses1DataContext()
            Dim loaded = dc.contracts.Single(Function(x) x.id = c.id)
            Assert.Equal("Kid.One(kid@x.example)", loaded.approvers.Single().Description)
            Assert.Equal("Two", loaded.licenses.Single().owner_last)
            Assert.Equal("created", loaded.logs.Single().entry)
            ' The log's contract reference resolves to the very object already loaded by this
            ' context.
            Assert.Same(loaded, loaded.logs.Single().contract)
        End Using
    End Sub

    <Fact>
    Public Sub ContractPastItsExpiryReadsAsExpired()
        Dim c = Database.SavedContract("Expiring Co")
        c.dategrantedfirstlicense = Date.Now.AddYears(-2)
        c.dateexpiry = Date.Now.AddDays(-1)
        Assert.True(contract.SaveOrUpdate(c, logger))
        ' This contract has no first grant date, so a past expiry alone is expected to leave it
        ' OK.
        Dim never = Database.SavedContract("Never Granted Co")
        never.dateexpiry = Date.Now.AddDays(-1)
        Assert.True(contract.SaveOrUpdate(never, logger))

        Dim all = contract.GetAll()
        ' GetAll and GetByID both work out the status on read, giving Expired for the granted
        ' contract whose expiry has passed.
        Assert.Equal(CInt(SysaviaContractStatus.Expired), all.Single(Function(x) x.id = c.id).status)
        Assert.Equal(CInt(SysaviaContractStatus.OK), all.Single(Function(x) x.id = never.id).status)
        Assert.Equal(CInt(SysaviaContractStatus.Expired), contract.GetByID(c.id).status)
    End Sub

    <Fact>
    Public Sub ExpiresBeforeFindsContractsExpiringBetweenNowAndTheDate()
        Dim soon = Database.SavedContract("Soon Co")
        soon.dateexpiry = Date.Now.AddDays(10)
        contract.SaveOrUpdate(soon, logger)
        Dim later = Database.SavedContract("Later Co")
        later.dateexpiry = Date.Now.AddDays(60)
        contract.SaveOrUpdate(later, logger)
        Dim past = Database.SavedContract("Past Co")
        past.dateexpiry = Date.Now.AddDays(-10)
        contract.SaveOrUpdate(past, logger)

        ' The window runs from now to 30 days ahead: 10 days is inside it, 60 days is beyond it,
        ' and 10 days ago is before now.
        Dim found = Ids(contract.ExpiresBefore(Date.Now.AddDays(30)))
        Assert.Contains(soon.id, found)
        Assert.DoesNotContain(later.id, found)
        Assert.DoesNotContain(past.id, found)
    End Sub

    <Fact>
    Public Sub SearchMatchesEachField()
        ' A contract with a licence that is read first: its licences load while the rest are read.
        Database.SavedLicense(Database.SavedContract("First Read Co").id, "Bob", "Ray")
        ' The second argument sets the product, which the Product search below finds regardless of
        ' case.
        Dim c = Database.SavedContract("Searchable Widgets", "Phone Control Tool")
        c.lictype = "Enterprise"
        c.licmax = 4321
        c.emaildomain = "widgets.example"
        c.address1 = "12 Quay Street"
        c.address2 = "Floor 3"
        c.country = "Iceland"
        contract.SaveOrUpdate(c, logger)
        Database.SavedLicense(c.id, "Zelda", "Quince")
        Database.SavedApprover(c.id, "Xavier", "Yardley", "xy@widgets.example", "pw")

        ' The ID field is searched with the ComplexID string, not the plain numeric id.
        Assert.Contains(c.id, Ids(contract.Search("ID", c.ComplexID, logger)))
        Assert.Contains(c.id, Ids(contract.Search("Product", "PHONE control", logger)))
        Assert.Contains(c.id, Ids(contract.Search("License Type", "enterp", logger)))
        ' The search value is expected to be trimmed, and only this contract has a maximum of
        ' 4321.
        Assert.Equal({c.id}, Ids(contract.Search("Licenses Max", " 4321 ", logger)))
        ' The license owner Zelda Quince is found by "zelda.quin", so licensed users match on a
        ' dotted form of the name, ignoring case.
        Assert.Equal({c.id}, Ids(contract.Search("Licensed User", "zelda.quin", logger)))
        Assert.Equal({c.id}, Ids(contract.Search("Email Domain", "widgets.EXAMPLE", logger)))
        Assert.Equal({c.id}, Ids(contract.Search("Company", "searchable", logger)))
        ' The two address lines and the country are matched as one text, in which "street floor 3,
        ' iceland" appears.
        Assert.Equal({c.id}, Ids(contract.Search("Address", "street floor 3, iceland", logger)))
        Assert.Equal({c.id}, Ids(contract.Search("Approvers", "yardley", logger)))
        Assert.Empty(contract.Search("Approvers", "nobody-at-all", logger))

        ' (All) reaches every field, approver names, the address and the license maximum included.
        Assert.Equal({c.id}, Ids(contract.Search("(All)", "xavier", logger)))
        Assert.Equal({c.id}, Ids(contract.Search("(All)", "quay street", logger)))
        Assert.Equal({c.id}, Ids(contract.Search("(All)", "4321", logger)))

        ' An unknown field name gives an empty result rather than an error.
        Assert.Empty(contract.Search("Colour", "red", logger))
    End Sub

    <Fact>
    Public Sub AuthenticateChecksEmailAndPasswordOfTheContractsApprovers()
        Dim c = Database.SavedContract("Auth Co")
        Database.SavedApprover(c.id, "Ann", "Lee", "ann.lee@auth.example", "s3cret")
        Dim other = Database.SavedContract("Other Co")

        ' The email is compared without regard to case, the password must match, and the approver
        ' must belong to the contract the ComplexID names.
        Assert.True(contract.Authenticate(c.ComplexID, "ANN.LEE@auth.example", "s3cret", logger))
        Assert.False(contract.Authenticate(c.ComplexID, "ann.lee@auth.example", "wrong", logger))
        Assert.False(contract.Authenticate(other.ComplexID, "ann.lee@auth.example", "s3cret", logger))
        ' "12" followed by a five-digit padded id is not a valid ComplexID, so the check fails
        ' even with correct credentials.
        Assert.False(contract.Authenticate("12" & c.id.ToString("00000"), "ann.lee@auth.example", "s3cret", logger))
        Assert.False(contract.Authenticate("129999", "ann.lee@auth.example", "s3cret", logger))
    End Sub
End Class
