Imports DAL
Imports Xunit

''' <summary>
''' Not in the database collection: these tests only build contracts in memory.
''' </summary>
Public Class ContractRulesTests
    Private ReadOnly logger As New AdvancedLogger("contract-rules")

    ''' <summary>
    ''' Builds an unsaved contract from Init's defaults plus the fields the expiry rules depend on.
    ''' </summary>
    Private Shared Function NewContract(ByVal product As String, ByVal lictype As String, ByVal years As Integer, ByVal granted As Date) As contract
        Dim c As New contract
        c.Init()
        c.product = product
        c.lictype = lictype
        c.subscriptionperiod = years
        c.dategrantedfirstlicense = granted
        Return c
    End Function

    <Fact>
    Public Sub ComputeExpiryFollowsProductAndLicenseType()
        Dim granted As New Date(2024, 3, 1)
        Dim basic = NewContract(SysaviaProducts.ReportTool, "Basic", 2, granted)
        basic.ComputeExpiry(logger)
        Assert.Equal(contract.MaxDate, basic.dateexpiry)
        Assert.Equal("Never", basic.ExpiryStr())

        Dim pro = NewContract(SysaviaProducts.ReportTool, "Professional", 2, granted)
        pro.ComputeExpiry(logger)
        ' Professional expires the subscription period after the first grant: 1 Mar 2024 plus 2
        ' years gives 1 Mar 2026, while Basic never expires.
        Assert.Equal(New Date(2026, 3, 1), pro.dateexpiry)
        Assert.Equal("1 Mar 2026", pro.ExpiryStr())

        ' With no grant date the phone tool keeps EmptyDate, and ExpiryStr shows the period in
        ' years, singular for 1.
        Dim phone = NewContract(SysaviaProducts.PhoneControlTool_Desktop, "", 1, contract.EmptyDate)
        phone.ComputeExpiry(logger)
        Assert.Equal(contract.EmptyDate, phone.dateexpiry)
        Assert.Equal("1 year", phone.ExpiryStr())
        phone.subscriptionperiod = 3
        Assert.Equal("3 years", phone.ExpiryStr())

        Dim other = NewContract(SysaviaProducts.PagingAnnouncer, "", 1, granted)
        other.ComputeExpiry(logger)
        Assert.Equal(contract.MaxDate, other.dateexpiry)
        ' A product with no expiry rule gets MaxDate, and ExpiryStr returns a marker text naming
        ' the product.
        Assert.Equal("contract.ExpiryStr --> [Unknown Product: Paging Announcer]", other.ExpiryStr())
    End Sub

    <Fact>
    Public Sub StatusFlagsFollowStatusAndExpiry()
        Dim c = NewContract(SysaviaProducts.ReportTool, "Basic", 1, contract.EmptyDate)
        c.dateexpiry = Date.Now.AddDays(-1)
        Assert.True(c.IsActive)
        ' A past expiry doesn't count while no first grant date is set.
        Assert.False(c.HasExpired)
        c.dategrantedfirstlicense = Date.Now.AddYears(-1)
        Assert.True(c.HasExpired)
        c.status = SysaviaContractStatus.Internal
        Assert.True(c.IsInternal)
        ' Internal status makes the contract inactive.
        Assert.False(c.IsActive)
        c.status = SysaviaContractStatus.Expired
        c.dateexpiry = Date.Now.AddDays(1)
        ' Expired status alone makes HasExpired true, even with the expiry date in the future.
        Assert.True(c.HasExpired)
    End Sub

    <Fact>
    Public Sub ComplexIdRoundTripsAndRejectsOthers()
        Dim c As New contract With {.id = 42}
        ' The id 42 padded to four digits follows "12"; GetRealID gives -1 for another prefix, a
        ' wrong length, non-digits or Nothing.
        Assert.Equal("120042", c.ComplexID)
        Assert.Equal(42, contract.GetRealID(c.ComplexID))
        Assert.Equal(-1, contract.GetRealID("130042"))
        Assert.Equal(-1, contract.GetRealID("1200042"))
        Assert.Equal(-1, contract.GetRealID("12abcd"))
        Assert.Equal(-1, contract.GetRealID(Nothing))
    End Sub

    <Fact>
    Public Sub PrefixAbbreviatesLicenseTypes()
        Assert.Equal("Basic", contract.Prefix("Basic"))
        Assert.Equal("Std", contract.Prefix("Standard"))
        Assert.Equal("Prof", contract.Prefix("Professional"))
        Assert.Equal("Ent", contract.Prefix("Enterprise"))
        ' An unknown license type gives an empty prefix.
        Assert.Equal("", contract.Prefix("Gold"))
    End Sub
End Class
