' Maps the dbo.globals table of key/value settings to a LINQ to SQL entity. Shared helpers on the
' entity read, list, save and delete rows by id or by key name. Each helper opens its own
' DataClasses1DataContext and disposes it before returning, so a returned entity is no longer
' tracked by a live context. Store and Retrieve are built on getByKeyName and SaveOrUpdate, and
' the phone-control and updated-phone-group helpers are built on Store and Retrieve. Some settings
' hold a separator-delimited list in one value, which getValueList, setValueFromList and
' isStringContainsKeyValueItem split and join. Most helpers catch exceptions, log them through the
' supplied logger, and return Nothing, False, an empty string or an empty list instead of
' throwing.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="dbo.globals")> _
Public Class [global]
    Private _id As Int32

    Private _keyname As String

    Private _value As String

    ''' <summary>
    ''' AutoSync OnInsert writes the database-generated identity back into _id after SubmitChanges
    ''' inserts the row, so a newly saved entity carries its id.
    ''' </summary>
    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
    Public Property id() As Int32

        Get

            Return Me._id

        End Get

        Set(value As Int32)

            If ((Me._id = value) = False) Then

                Me._id = value

            End If

        End Set

    End Property

    <Column(Storage:="_keyname", DbType:="NVarChar(50) NOT NULL", CanBeNull:=False)> _
    Public Property keyname() As String

        Get

            Return Me._keyname

        End Get

        Set(value As String)

            ' String.Equals treats two Nothing values as equal but Nothing and "" as different, so
            ' changing Nothing to "" does assign.
            If (String.Equals(Me._keyname, value) = False) Then

                Me._keyname = value

            End If

        End Set

    End Property

    <Column(Storage:="_value", DbType:="NVarChar(MAX) NOT NULL", CanBeNull:=False)> _
    Public Property value() As String

        Get

            Return Me._value

        End Get

        Set(value As String)

            If (String.Equals(Me._value, value) = False) Then

                Me._value = value

            End If

        End Set

    End Property

    Public Overrides Function ToString() As String
        ' Used in log messages such as those in getID and SaveOrUpdate.
        Return ObjectDumper.Dump(Me, 0)
    End Function

    ''' <summary>
    ''' The copy keeps id at 0, so passing it to SaveOrUpdate matches an existing row by keyname,
    ''' not by id.
    ''' </summary>
    Public Function Copy() As [global]
        Dim _p As [global] = New [global]()
        _p.keyname = Me.keyname
        _p.value = Me.value
        Return _p
    End Function

    Public Shared Function getKeyName(id As Integer, logger As AdvancedLogger) As String
        ' A negative id returns "" without a query, while a failed lookup returns Nothing, so
        ' callers can get two different empty results.
        If id < 0 Then Return ""
        Dim result As [global]
        Try
            Using dc As New DataClasses1DataContext()
                result = (From v In dc.globals _
                      Where v.id = id).SingleOrDefault
                Return result.keyname
            End Using
        Catch ex As Exception
            logger.LogException(ex, "[DAL] globals getKeyName() id =" + id.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' SingleOrDefault returns Nothing when no row has the key and throws if two rows share it;
    ''' that exception is caught here, so both cases reach the caller as Nothing.
    ''' </summary>
    Public Shared Function getByKeyName(keyname As String, logger As AdvancedLogger) As [global]
        Try
            Using dc As New DataClasses1DataContext()
                Return (From v In dc.globals _
                      Where v.keyname = keyname).SingleOrDefault
            End Using
        Catch ex As Exception
            logger.LogException(ex, "[DAL] globals getKeyName() keyname =" + keyname.ToString)
            Return Nothing
        End Try

    End Function

    Public Shared Function getID(id As Integer, logger As AdvancedLogger) As [global]
        Dim result As [global]
        Try
            Using dc As New DataClasses1DataContext()

                logger.LeaveMethod()
                result = (From v In dc.globals _
                      Where v.id = id).SingleOrDefault
                logger.LogString("[DAL] globals getKeyName() id =" + id.ToString + " ->  " + result.ToString)
                Return result
            End Using
        Catch ex As Exception
            logger.LogException(ex, "[DAL] globals getKeyName() id =" + id.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the overload below, this one takes no logger and does not catch, so database errors
    ''' reach the caller.
    ''' </summary>
    Public Shared Function GetList() As List(Of [global])
        Using dc As New DataClasses1DataContext()

            Return dc.globals.ToList
        End Using
    End Function

    Public Shared Function GetList(filter As Search_globalC, logger As AdvancedLogger) As List(Of [global])
        Try
            Using dc As New DataClasses1DataContext()

                Dim reslist As List(Of [global])
                ' Disabled filter returns every row in database order. Enabled with an empty
                ' KeyName selects the exact Id; otherwise rows whose keyname contains KeyName are
                ' returned, e.g. "Phone" matches "PhoneControl" and "BA_PhoneGroups_Updated".
                ' Enabled results are ordered by id, and Value is never used as a criterion.
                If filter.enabled Then

                    If String.IsNullOrEmpty(filter.KeyName) Then
                        Dim results = From r In dc.globals _
                       Where r.id = filter.Id

                        reslist = results.OrderBy(Function(r) r.id).ToList

                    Else
                        Dim results = From r In dc.globals _
                       Where r.keyname.Contains(filter.KeyName)

                        reslist = results.OrderBy(Function(r) r.id).ToList

                    End If


                Else

                    Dim results = From r In dc.globals
                    reslist = results.ToList

                End If
                logger.Write(String.Format("[DAL] globals GetList() List returning: {0};Filter={1}", reslist.Count, filter))
                logger.LeaveMethod()
                Return reslist
            End Using
        Catch ex As Exception
            logger.LogException(ex, "[DAL] globals GetList() filter =" + filter.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Matches by keyname, not id. If a row with that key exists, the copy loaded into this context
    ''' is updated; otherwise _g itself is inserted and AutoSync fills in its id. _g is never
    ''' reassigned, so the caller keeps the same reference.
    ''' </summary>
    Public Shared Function SaveOrUpdate(ByRef _g As [global], logger As AdvancedLogger) As Boolean

        Try
            Using dc As New DataClasses1DataContext()


                Dim keyname = _g.keyname

                Dim result As [global] = (From v In dc.globals _
                      Where v.keyname = keyname).SingleOrDefault

                If result Is Nothing Then
                    dc.globals.InsertOnSubmit(_g)
                Else
                    ' Updating the row loaded in this context means _g is never attached when the
                    ' key already exists.
                    result.keyname = _g.keyname
                    result.value = _g.value
                End If
                dc.SubmitChanges()

            End Using

            Return True

        Catch ex As Exception

            logger.LogException(ex, "[DAL] globals SaveOrUpdate() _g =" + _g.ToString)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' An unknown id queues nothing, SubmitChanges has no work, and True is still returned.
    ''' </summary>
    Public Shared Function Delete(id As Integer, logger As AdvancedLogger) As Boolean

        Try
            Using dc As New DataClasses1DataContext()

                Dim result As [global] = (From v In dc.globals _
                      Where v.id = id).SingleOrDefault
                If Not result Is Nothing Then dc.globals.DeleteOnSubmit(result)
                dc.SubmitChanges()

            End Using

            Return True

        Catch ex As Exception

            logger.LogException(ex, "[DAL] globals Delete() id =" + id.ToString)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Always returns a list, never Nothing. Split treats separator as a set of characters, so "; "
    ''' splits on both ';' and ' ', and "a; b" gives "a", "", "b". Empty entries are kept, e.g.
    ''' "7945," gives "7945" and "".
    ''' </summary>
    Public Shared Function getValueList(keyname As String, separator As String, logger As AdvancedLogger) As List(Of String)
        Dim result As New List(Of String)
        Try
            If String.IsNullOrEmpty(keyname) Or String.IsNullOrEmpty(separator) Then
                Return result
            End If
            Dim global_value As [global] = getByKeyName(keyname, logger)

            If Not global_value Is Nothing AndAlso Not String.IsNullOrEmpty(global_value.value) Then

                result = global_value.value.Split(separator.ToArray).ToList
                logger.LogString("[DAL] globals getValueList() keyname = " + keyname + " separator = " + separator)

            End If
            Return result
        Catch ex As Exception
            logger.LogException(ex, "[DAL] globals getValueList() keyname =" + keyname.ToString)
            Return result
        End Try

    End Function


    ''' <summary>
    ''' Only updates an existing key; an unknown key returns False without creating a row, unlike
    ''' Store. values is only read. For example, {"a","b"} with "," stores "a,b".
    ''' </summary>
    Public Shared Function setValueFromList(keyname As String, separator As String, ByRef values As List(Of String), logger As AdvancedLogger) As Boolean

        Dim result As [global] = getByKeyName(keyname, logger)

        Try
            If Not result Is Nothing Then
                result.value = String.Join(separator, values.ToArray)
                Return SaveOrUpdate(result, logger)

            End If
        Catch ex As Exception
            logger.LogException(ex, "[DAL] globals setValueFromList() keyname =" + keyname.ToString)

        End Try

        Return False
    End Function


    Public Shared Function isStringContainsKeyValueItem(keyname As String, separator As String, value As String, logger As AdvancedLogger) As Boolean

        Try

            Dim items As List(Of String) = getValueList(keyname, separator, logger)


            ' getValueList always returns a list, so in practice only an empty or Nothing value
            ' makes this method return False before the loop.
            If Not items Is Nothing And Not String.IsNullOrEmpty(value) Then
                Dim result As Boolean = False
                Dim counter As Int32 = 0
                ' The loop stops at the first matching entry.
                Do While (counter < items.Count And result = False)
                    ' This tests whether the model contains a list entry, not equality: "7965"
                    ' matches model "CP-7965G", but an entry "794" doesn't match the longer number
                    ' "7945". An empty entry, such as the one from a trailing comma in "7945,", is
                    ' skipped.
                    Dim item As String = items.Item(counter)
                    ' Regex.Escape makes an entry such as "7.9" match literally instead of as a
                    ' pattern.
                    If item <> "" AndAlso Text.RegularExpressions.Regex.IsMatch(value, "(?<!\d)" & Text.RegularExpressions.Regex.Escape(item) & "(?!\d)") Then
                        result = True
                    End If
                    counter = counter + 1
                Loop

                Return result

            End If

            Return False

        Catch ex As Exception
            ' Logged with the context text "notset" through the variant that also leaves the
            ' method.
            logger.LogExceptionLeaveMethod(ex, "notset")
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Reverse direction of the method above: tests whether the stored value contains the trimmed
    ''' argument as a plain substring, with no separator handling, so "Hold" matches a stored
    ''' "Hold,Resume" and also "OnHold".
    ''' </summary>
    Public Shared Function isKeyValueContainsString(keyname As String, value As String, logger As AdvancedLogger) As Boolean

        Try

            Dim global_value As [global] = getByKeyName(keyname, logger)

            If Not String.IsNullOrEmpty(global_value.value) And Not String.IsNullOrEmpty(value) Then
                If Not String.IsNullOrEmpty(value.Trim) AndAlso global_value.value.Contains(value.Trim) Then
                    Return True
                End If
            End If

            Return False

        Catch ex As Exception
            logger.LogException(ex, "notset")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Uses a fixed key with a comma separator and logs the model and result on every call.
    ''' </summary>
    Public Shared Function isModelToHideCiscoCallMenuItems(model As String, logger As AdvancedLogger) As Boolean
        Dim result As Boolean = isStringContainsKeyValueItem("PhoneModelsHideCiscoCallMenus", ",", model, logger)
        logger.Write("isModelToHideCiscoCallMenuItems=>" & model & " | " & result.ToString)
        Return result

    End Function

    ''' <summary>
    ''' Uses a fixed key and substring matching, and logs the item and result on every call.
    ''' </summary>
    Public Shared Function isRemoveableCiscoCallMenuItem(item As String, logger As AdvancedLogger) As Boolean
        Dim result As Boolean = isKeyValueContainsString("RemovableCiscoCallMenus", item, logger)
        logger.Write("isRemoveableCiscoCallMenuItem=>" & item & " | " & result.ToString)
        Return result

    End Function

    ''' <summary>
    ''' Returns "" both when the OwnIP key is missing, which is logged, and when the lookup fails.
    ''' </summary>
    Public Shared Function GetMyIP(ByVal logger As AdvancedLogger) As String

        Dim result As String = ""
        Try

            Dim myip As [global] = getByKeyName("OwnIP", logger)

            If Not myip Is Nothing Then
                result = myip.value
            Else
                logger.Write("Cannot get global own ip setting.")
            End If
            Return result

        Catch ex As Exception
            logger.LogException(ex, "[DAL] globals GetMyIP()")
            Return ""
        End Try

    End Function

    Public Shared Function SavePhoneControlSettings(settings As String, logger As AdvancedLogger) As Boolean
        Return Store("PhoneControl", settings, logger)
    End Function

    ''' <summary>
    ''' settings is only written when the key exists, so on False it keeps whatever the caller put
    ''' in it.
    ''' </summary>
    Public Shared Function GetPhoneControlSettings(ByRef settings As String, logger As AdvancedLogger) As Boolean
        Return Retrieve("PhoneControl", settings, logger)
    End Function

    Public Shared Function GetUpdatedPhoneGroups(ByVal logger As AdvancedLogger) As List(Of Int32)

        Try

            Dim result As String = ""
            ' result starts as "" because Retrieve leaves it untouched when the key is missing.
            If Retrieve("BA_PhoneGroups_Updated", result, logger) Then

                Dim results As New List(Of Int32)
                ' The value is comma-separated integers; empty entries are dropped, so "3,,7"
                ' gives {3,7}. Any non-numeric entry makes Int32.Parse throw, and the whole result
                ' becomes an empty list.
                results.AddRange((From id As String In result.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries) Select Int32.Parse(id)))

                Return results

            End If

            Return New List(Of Int32)

        Catch ex As Exception

            logger.LogException(ex, "global.GetUpdatedPhoneGroups()")
            Return New List(Of Int32)

        End Try

    End Function

    ''' <summary>
    ''' Appends id only when it is absent, e.g. stored "3,7" plus 5 becomes "3,7,5". Store's Boolean
    ''' result is ignored, so a failed save is only visible in the log.
    ''' </summary>
    Public Shared Sub AddUpdatedPhoneGroup(ByVal id As Int32, ByVal logger As AdvancedLogger)

        Try

            Dim updatedPhoneGroups As List(Of Int32) = GetUpdatedPhoneGroups(logger)
            If Not updatedPhoneGroups.Contains(id) Then

                updatedPhoneGroups.Add(id)
                Store("BA_PhoneGroups_Updated", String.Join(",", updatedPhoneGroups), logger)

            End If

        Catch ex As Exception

            logger.LogException(ex, "global.AddUpdatedPhoneGroup()")

        End Try

    End Sub

    ''' <summary>
    ''' Removing the last id stores "", which GetUpdatedPhoneGroups reads back as an empty list.
    ''' </summary>
    Public Shared Sub RemoveUpdatedPhoneGroup(ByVal id As Int32, ByVal logger As AdvancedLogger)

        Try

            Dim updatedPhoneGroups As List(Of Int32) = GetUpdatedPhoneGroups(logger)
            If updatedPhoneGroups.Contains(id) Then

                updatedPhoneGroups.Remove(id)
                Store("BA_PhoneGroups_Updated", String.Join(",", updatedPhoneGroups), logger)

            End If

        Catch ex As Exception

            logger.LogException(ex, "global.RemoveUpdatedPhoneGroup()")

        End Try

    End Sub

    ''' <summary>
    ''' Upserts by key. It reuses the entity that getByKeyName loaded or builds a new one, and
    ''' SaveOrUpdate then queries by keyname again, so each call reads the key twice.
    ''' </summary>
    Public Shared Function Store(ByVal key As String, ByVal value As String, ByVal logger As AdvancedLogger) As Boolean

        Try

            Dim o As [global] = getByKeyName(key, logger)
            If Not o Is Nothing Then
                o.value = value

            Else
                o = New [global]()
                o.keyname = key
                o.value = value

            End If

            Return SaveOrUpdate(o, logger)

        Catch ex As Exception

            logger.LogException(ex, "global.Store() key = " + key + ", value = " + value)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' value is written only when the key exists and True is returned; on False the caller's
    ''' variable is unchanged.
    ''' </summary>
    Public Shared Function Retrieve(ByVal key As String, ByRef value As String, ByVal logger As AdvancedLogger) As Boolean

        Try

            Dim setting As [global] = getByKeyName(key, logger)
            If Not setting Is Nothing Then

                value = setting.value
                Return True
            End If

            Return False
        Catch ex As Exception
            logger.LogException(ex, "global.Retrieve() key = " + key)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Filter object for GetList. Its defaults leave enabled False, so a fresh instance lists all
    ''' rows; ToString prints every field for the log.
    ''' </summary>
    Public Class Search_globalC

        Public Id As Int32 = 0

        Public KeyName As String = ""

        Public Value As String = ""

        Public enabled As Boolean = False

        Public Overrides Function ToString() As String
            Return String.Format("Id={0};KeyName={1};Value={2};enabled={3}", Me.Id, Me.KeyName, Me.Value, Me.enabled.ToString)
        End Function


    End Class

End Class
