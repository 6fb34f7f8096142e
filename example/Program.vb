Imports CoreL
Imports DAL

Module Program
    ''' <summary>
    ''' Runs one pass through the data layer: it saves a contract with an approver and a licence,
    ''' finds and authenticates them, then round-trips a licensing request through XML.
    ''' </summary>
    Sub Main()
        Dim logger As New AdvancedLogger("example")

        ' A contract, with an approver and a licence.
        Dim c As New contract
        c.Init()
        c.product = SysaviaProducts.ReportTool
        c.lictype = SysaviaLicenses.Professional
        c.company = "Example Widgets"
        contract.SaveOrUpdate(c, logger)

        ' The approver and the licence are built after the contract is saved and take c.id as
        ' their key to it. Only the MD5 of the password is stored; Authenticate below is given the
        ' plain text.
        Dim a As New approver With {.fk_contract = c.id, .firstname = "Ann", .lastname = "Lee", .email = "ann.lee@widgets.example",
                                    .password_md5 = Encryption.Encryption.MD5("s3cret"), .random_password = ""}
        a.Init()
        approver.SaveOrUpdate(a, logger)

        Dim l As New license
        l.Init()
        l.fk_contracts = c.id
        l.owner_first = "Bob"
        l.owner_last = "Ray"
        l.hid = "HID-0001"
        license.SaveOrUpdate(l, logger)
        Console.WriteLine("Saved contract {0} ({1}), {2}, {3}", c.ComplexID, c.company, a.Description, l.ToString())

        ' Found again by a search, and the approver signed in.
        For Each found As contract In contract.Search("Licensed User", "bob.ray", logger).Where(Function(x) x.id = c.id)
            Console.WriteLine("Search ""Licensed User"" bob.ray found: {0}", found.ToString())
        Next
        Console.WriteLine("Ann signs in: {0}", contract.Authenticate(c.ComplexID, a.email, "s3cret", logger))
        Console.WriteLine("Ann with a wrong password: {0}", contract.Authenticate(c.ComplexID, a.email, "guess", logger))

        ' A licensing request, turned into XML and back.
        Dim request As New LicensingRequest With {.RequestType = LicensingRequestType.newOrder, .ContractID = c.ComplexID, .Product = c.product}
        ' The hardware ID is set through SetHardwareID, and read back from HardwareID after the
        ' round trip.
        request.SetHardwareID(l.hid)
        Dim xml As String = request.ToXml()
        Console.WriteLine(xml)
        ' Parsing the XML just produced should give back the same type, contract and hardware ID.
        Dim back As LicensingRequest = LicensingRequest.FromXml(xml)
        Console.WriteLine("Back from XML: {0} for contract {1}, hardware {2}", back.RequestType, back.ContractID, back.HardwareID)
    End Sub
End Module
