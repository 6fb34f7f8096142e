Imports DAL
Imports Xunit

<Collection("database")>
Public Class GlobalTests
    Private ReadOnly logger As AdvancedLogger = Database.Logger

    <Fact>
    Public Sub StoreAddsThenChangesAKeyAndRetrieveReadsIt()
        ' A random key keeps this test apart from keys that other tests leave in the same
        ' database.
        Dim key = "Key" & Guid.NewGuid.ToString("N")
        Dim value As String = "untouched"
        ' Retrieve reports False for a missing key and leaves the ByRef value as it was.
        Assert.False([global].Retrieve(key, value, logger))
        Assert.Equal("untouched", value)

        Assert.True([global].Store(key, "first", logger))
        ' Storing to an existing key changes its value instead of adding a row, as the Single
        ' check below confirms.
        Assert.True([global].Store(key, "second", logger))
        Assert.True([global].Retrieve(key, value, logger))
        Assert.Equal("second", value)
        ' Storing Nothing is refused.
        Assert.False([global].Store(key, Nothing, logger))

        Dim g = [global].getByKeyName(key, logger)
        Assert.Equal(key, [global].getKeyName(g.id, logger))
        Assert.Equal("second", [global].getID(g.id, logger).value)
        Assert.Contains("keyname=" & key, g.ToString)
        Assert.Single([global].GetList().Where(Function(x) x.keyname = key))

        Dim copy = g.Copy()
        ' Copy clears the id, so SaveOrUpdate gets an object without the original row's id.
        Assert.Equal(0, copy.id)
        copy.value = "third"
        Assert.True([global].SaveOrUpdate(copy, logger))
        Assert.Equal("third", [global].getByKeyName(key, logger).value)

        Dim byName = [global].GetList(New [global].Search_globalC With {.enabled = True, .KeyName = key}, logger)
        Dim byId = [global].GetList(New [global].Search_globalC With {.enabled = True, .Id = g.id}, logger)
        Assert.Equal({g.id}, byName.Select(Function(x) x.id))
        Assert.Equal({g.id}, byId.Select(Function(x) x.id))
        Assert.Contains(g.id, [global].GetList(New [global].Search_globalC, logger).Select(Function(x) x.id))

        Assert.True([global].Delete(g.id, logger))
        Assert.Null([global].getByKeyName(key, logger))
        ' getKeyName gives an empty string for -1 but Nothing for an id that was deleted.
        Assert.Equal("", [global].getKeyName(-1, logger))
        Assert.Null([global].getKeyName(g.id, logger))
    End Sub

    <Fact>
    Public Sub ValueListsSplitOnEachSeparatorCharacterAndMatchByContaining()
        [global].Store("PhoneModelsHideCiscoCallMenus", "7945,7965,", logger)
        [global].Store("RemovableCiscoCallMenus", "Park,Hold", logger)
        [global].Store("ShortModels", "794", logger)
        ' Splitting keeps the empty item after the trailing comma.
        Assert.Equal({"7945", "7965", ""}, [global].getValueList("PhoneModelsHideCiscoCallMenus", ",", logger))
        Assert.False([global].isStringContainsKeyValueItem("ShortModels", ",", "Cisco 7945", logger))
        ' An empty separator gives an empty list.
        Assert.Empty([global].getValueList("PhoneModelsHideCiscoCallMenus", "", logger))
        Assert.True([global].isModelToHideCiscoCallMenuItems("Cisco 7965G", logger))
        Assert.False([global].isModelToHideCiscoCallMenuItems("Cisco 8841", logger))
        ' " Hold " contains the stored item "Hold", so it matches despite the spaces.
        Assert.True([global].isRemoveableCiscoCallMenuItem(" Hold ", logger))
        Assert.False([global].isRemoveableCiscoCallMenuItem("Transfer", logger))
        ' A key that doesn't exist gives False.
        Assert.False([global].isKeyValueContainsString("NoSuchKey", "Hold", logger))

        Dim values As New List(Of String) From {"8841", "8851"}
        Assert.True([global].setValueFromList("PhoneModelsHideCiscoCallMenus", ";", values, logger))
        ' The list was joined with ";", so the key is read back with ";" as separator and
        ' "CP-8851" contains the item "8851".
        Assert.True([global].isStringContainsKeyValueItem("PhoneModelsHideCiscoCallMenus", ";", "CP-8851", logger))
        ' setValueFromList returns False for a key that doesn't exist.
        Assert.False([global].setValueFromList("NoSuchKey", ";", values, logger))
    End Sub

    <Fact>
    Public Sub PhoneSettingsGroupsAndOwnIp()
        Dim settings As String = ""
        Assert.True([global].SavePhoneControlSettings("<settings/>", logger))
        Assert.True([global].GetPhoneControlSettings(settings, logger))
        Assert.Equal("<settings/>", settings)

        [global].Store("BA_PhoneGroups_Updated", "3,,7", logger)
        ' Empty items between commas are skipped when the stored text is parsed into group
        ' numbers.
        Assert.Equal({3, 7}, [global].GetUpdatedPhoneGroups(logger))
        [global].AddUpdatedPhoneGroup(9, logger)
        [global].AddUpdatedPhoneGroup(3, logger)
        [global].RemoveUpdatedPhoneGroup(7, logger)
        Dim stored As String = ""
        [global].Retrieve("BA_PhoneGroups_Updated", stored, logger)
        ' Adding 3 again doesn't duplicate it, 9 is appended, and removing 7 leaves "3,9".
        Assert.Equal("3,9", stored)
        [global].Store("BA_PhoneGroups_Updated", "3,x", logger)
        ' One non-numeric item makes the whole list come back empty.
        Assert.Empty([global].GetUpdatedPhoneGroups(logger))

        ' Before OwnIP is stored, GetMyIP gives an empty string.
        Assert.Equal("", [global].GetMyIP(logger))
        [global].Store("OwnIP", "127.0.0.1", logger)
        Assert.Equal("127.0.0.1", [global].GetMyIP(logger))
    End Sub

    <Fact>
    Public Sub MailServerIsInsertedOnceThenUpdatedAndDeleted()
        ' Delete is expected to succeed even when there is no mail server row, and to leave none.
        Assert.True(MailServer.Delete(logger))
        Assert.Null(MailServer.getSingle())

        Dim m As New MailServer
        m.init()
        m.Name = "main"
        m.Host = "mail.example"
        m.Password = "topsecret"
        Assert.True(MailServer.Save(m, logger))
        Dim other As New MailServer
        other.init()
        other.Name = "replacement"
        other.Port = "587"
        other.SSL = True
        ' The second Save doesn't add a row: it overwrites the single existing one, which keeps
        ' the first ID.
        Assert.True(MailServer.Save(other, logger))

        Dim read = MailServer.getSingle()
        Assert.Equal(m.ID, read.ID)
        Assert.Equal("replacement", read.Name)
        Assert.Equal("587", read.Port)
        Assert.True(read.SSL)
        Assert.Contains("Name=replacement", read.ToString)

        Assert.True(MailServer.Delete(logger))
        Assert.Null(MailServer.getSingle())
    End Sub
End Class
