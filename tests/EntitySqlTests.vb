Imports System.Data.SqlClient

<Collection("SQL Server")>
Public Class EntitySqlTests
    Private ReadOnly m_Sql As SqlServerFixture

    Public Sub New(sql As SqlServerFixture)
        m_Sql = sql
        ' xUnit builds a new instance of this class for each test, so the Widget table is dropped
        ' and recreated before every test and each one starts empty. The shared collection keeps
        ' these tests from running at the same time.
        m_Sql.Execute("IF OBJECT_ID(N'dbo.Widget', N'U') IS NOT NULL DROP TABLE [dbo].[Widget]; " & Widget.CREATE_TABLE)
    End Sub

    ''' <summary>
    ''' The caller owns the opened connection and disposes it.
    ''' </summary>
    Private Function Open() As SqlConnection
        Dim conn = m_Sql.GetConnectivity().GetSqlConnection()
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, which is DBNull.Value for a SQL NULL, as E10
    ''' checks with IsDBNull.
    ''' </summary>
    Private Function Scalar(conn As SqlConnection, sql As String) As Object
        Using cmd As New SqlCommand(sql, conn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub E8_SaveInsertsUpdatesChangedColumnsAndDeletesByKey()
        Using conn = Open()
            Dim first As New Widget(101, "Bolt", 1.25D) With {.Made = #2026-02-03 04:05:06#, .Active = True}
            Dim second As New Widget(102, "Nut", 0.5D)
            ' Both new widgets are inserted in one call, which returns the rows written: 2.
            Assert.Equal(2, BusinessEntityBaseWithSavePattern.SaveEntities({first, second}, conn))
            ' EndSaveEntity closes each save. Only after it does the test expect Unchanged, and
            ' later edits are then tracked against the saved values.
            first.EndSaveEntity() : second.EndSaveEntity()
            Assert.Equal(IPersistenceState.PersistenceStateEnum.Unchanged, first.PersistenceState)

            first.Name = "Big bolt"
            Assert.Equal("Name", first.GetChangedProperties())
            ' Price is changed outside the entity. The save below still leaves 9 in place, so the
            ' update wrote only Name, the one changed column.
            m_Sql.Execute("UPDATE Widget SET Price = 9 WHERE ID = 101")
            Assert.Equal(1, first.SaveEntity(conn))
            first.EndSaveEntity()
            Assert.Equal("Big bolt", Scalar(conn, "SELECT Name FROM Widget WHERE ID = 101"))
            Assert.Equal(9D, CDec(Scalar(conn, "SELECT Price FROM Widget WHERE ID = 101")))

            Dim loaded = New BusinessEntityCollection(Of Widget)
            loaded.AddRangeFromDatabase(Widget.LoadAll(conn))
            ' Removing a loaded widget from the collection queues it for deletion rather than just
            ' dropping it. The save then issues one delete by key, and the table is left with the
            ' single row 101.
            loaded.Remove(loaded.Single(Function(w) w.ID = 102))
            Assert.Equal(1, loaded.PendingDeleteCount)
            Assert.Equal(1, BusinessEntityBaseWithSavePattern.Save(loaded, conn))
            loaded.EndSaveEntities()
            Assert.Equal(1, CInt(Scalar(conn, "SELECT COUNT(*) FROM Widget")))
            Assert.False(loaded.HasPendingDeletes)

            ' A widget with no Name is refused with InvalidOperationException and nothing is
            ' written, so the row count stays at 1.
            Dim blank As New Widget(103, Nothing, 1D)
            Assert.Throws(Of InvalidOperationException)(Sub() blank.SaveEntity(conn))
            Assert.Equal(1, CInt(Scalar(conn, "SELECT COUNT(*) FROM Widget")))
        End Using
    End Sub

    <Fact>
    Public Sub E8_NewEntityWithUpsertInsertsOnlyWhenTheKeyIsFree()
        Using conn = Open()
            Assert.Equal(1, New Widget(111, "Gear", 3D).SaveEntity(conn))
            ' With UpsertOnSave, a new entity whose key already exists does not overwrite the row:
            ' ID 111 keeps the name Gear.
            Dim again As New Widget(111, "Other gear", 4D) With {.UpsertOnSave = True}
            again.SaveEntity(conn)
            Assert.Equal("Gear", Scalar(conn, "SELECT Name FROM Widget WHERE ID = 111"))
            ' With a free key the same flag inserts normally and reports one row.
            Dim fresh As New Widget(112, "Cog", 5D) With {.UpsertOnSave = True}
            Assert.Equal(1, fresh.SaveEntity(conn))
            Assert.Equal(2, CInt(Scalar(conn, "SELECT COUNT(*) FROM Widget")))
        End Using
    End Sub

    <Fact>
    Public Sub E9_LoadRegistersEntitiesAndReloadMergesIntoTheSameInstances()
        m_Sql.Execute("INSERT INTO Widget (ID, Name, Price, Made, Active) VALUES (121, 'Axle', 7.5, '2026-05-06 07:08:09', 1), (122, 'Hub', 2, NULL, 0)")
        Using conn = Open()
            Dim builder = Widget.GetWidgetLoadBuilder()
            ' Price <> 0 matches both inserted rows, 121 at 7.5 and 122 at 2.
            builder.WhereBuilder.Where(Widget.PriceDescriptor, Op.NE, 0D)
            Dim widgets = builder.Load(conn).OrderBy(Function(w) w.ID).ToList
            Assert.Equal({"Axle", "Hub"}, widgets.Select(Function(w) w.Name))
            Dim main = Widget.GetWidgetLoadBuilder()
            main.WhereBuilder.Where(Widget.IDDescriptor, Op.E, 121)
            ' The linked builder loads ID 122 alongside, but main.Load still returns only the main
            ' builder's one row. That row is the very instance loaded above, since loads reuse
            ' registered entities.
            Dim linked = main.AddLoadBuilder(Widget.GetWidgetLoadBuilder())
            linked.WhereBuilder.Where(Widget.IDDescriptor, Op.E, 122)
            Assert.Same(widgets(0), main.Load(conn).Single())
            Assert.Equal(#2026-05-06 07:08:09#, widgets(0).Made.Value)
            Assert.Null(widgets(1).Made)
            Assert.True(widgets(0).Active)
            Assert.Equal(IPersistenceState.PersistenceStateEnum.Unchanged, widgets(0).PersistenceState)
            ' A single-element key on IDDescriptor with the value 121 finds that same instance in
            ' DataContext.
            Dim key As New DataKey(Of Integer)
            key.Element1 = key.GetNewElement(Widget.IDDescriptor, 121)
            Assert.Same(widgets(0), DataContext.GetEntity(Of Widget)(key))

            m_Sql.Execute("UPDATE Widget SET Name = 'Long axle' WHERE ID = 121")
            ' Reloading after an outside update writes the new Name into the existing instance and
            ' leaves it Unchanged rather than Modified.
            Dim reloaded = builder.Load(conn)
            Assert.Same(widgets(0), reloaded.Single(Function(w) w.ID = 121))
            Assert.Equal("Long axle", widgets(0).Name)
            Assert.Equal(IPersistenceState.PersistenceStateEnum.Unchanged, widgets(0).PersistenceState)
        End Using
    End Sub
    <Fact>
    Public Sub E10_FilterTableNarrowsALoadAndIsDroppedOnDispose()
        m_Sql.Execute("INSERT INTO Widget (ID, Name, Price, Made, Active) VALUES (131, 'Kept', 1, '2026-03-01', 1), (132, 'Skip', 1, '2026-03-02', 1), (133, 'Late', 1, '2027-03-01', 1), (134, 'Undated', 1, NULL, 1)")
        ' The range takes in 131 and 132 but not 133, and 134 has no Made value. The range alone
        ' therefore leaves 131 and 132.
        Dim range As New DateRangePickerState With {.DateType = DateRangePickerState.DateTypeEnum.BetweenDateAndDate, .Date1 = #2026-01-01#, .Date2 = #2026-12-31#, .Active = True}
        ' NotName removes Skip (132), leaving only 131. The linked options carry their own
        ' FilterTableName, checked after disposal.
        Dim options As New WidgetLoadOptions With {.MadeRange = range, .UseNotName = True, .NotName = "Skip", .CreatePrimaryKeyOnTempTable = True,
            .Linked = New WidgetLoadOptions With {.UseNotName = True, .NotName = "Late"}}
        Using conn = Open()
            Dim builder = Widget.GetWidgetLoadBuilder()
            Using table = options.CreateAndPopulateFilterTable(conn)
                builder.DatabaseTableJoinQuery = "INNER JOIN " & table.FilterTableName & " f ON f.ID = t.ID"
                Assert.Equal({131}, builder.Load(conn).Select(Function(w) w.ID))
            End Using
            ' After disposal WasFilterTableCreated is back to False, and neither the options'
            ' filter table name nor the linked one is found in tempdb.
            Assert.False(options.WasFilterTableCreated)
            Assert.True(IsDBNull(Scalar(conn, "SELECT OBJECT_ID(N'tempdb.." & options.FilterTableName & "', N'U')")))
            Assert.True(IsDBNull(Scalar(conn, "SELECT OBJECT_ID(N'tempdb.." & options.Linked.FilterTableName & "', N'U')")))

            ' UseNotName with a NotName of Nothing filters nothing out, so all four widgets land
            ' in the filter table.
            Dim noName As New WidgetLoadOptions With {.UseNotName = True, .NotName = Nothing}
            Using table = noName.CreateAndPopulateFilterTable(conn)
                Assert.Equal(4, CInt(Scalar(conn, "SELECT COUNT(*) FROM " & table.FilterTableName)))
            End Using
            ' KeyColumns decide the filter table's columns, each typed from its descriptor and
            ' declared NOT NULL.
            noName.KeyColumns = {Widget.NameDescriptor, Widget.PriceDescriptor}
            Assert.Contains("(Name NVarChar(50) NOT NULL, Price Decimal(18, 2) NOT NULL)", noName.FilterTableQuery())
        End Using
    End Sub
    <Fact>
    Public Sub E11_DomainLateLoadsItsCodesAndSavesThemAfterItself()
        ' Both code tables are dropped and recreated, so the inserts below meet empty tables.
        m_Sql.Execute("IF OBJECT_ID(N'TestCode') IS NOT NULL DROP TABLE TestCode; IF OBJECT_ID(N'TestDomain') IS NOT NULL DROP TABLE TestDomain; " & TestCode.CREATE_TABLE & "; " & TestDomain.CREATE_TABLE)
        m_Sql.Execute("INSERT INTO TestDomain VALUES (7, 'Colours', NULL, 1); INSERT INTO TestDomain VALUES (8, 'Sizes', NULL, 1); " &
                      "INSERT INTO TestCode (DomainNumber, CodeNumber, Name, Active) VALUES (7, 1, 'Red', 1), (7, 2, 'Green', 1), (8, 1, 'Small', 1)")
        TestDomain.Connectivity = m_Sql.GetConnectivity()
        Using conn = Open()
            Dim colours = TestDomain.LoadAll(conn).Single(Function(d) d.DomainNumber = 7)
            ' The first late load returns True and brings in only domain 7's codes, 1 and 2. A
            ' code number that is missing gives Nothing.
            Assert.True(colours.EnsureCodesAreLateLoaded(conn))
            Assert.Equal("Green", colours.GetCode(2).Name)
            Assert.Equal({1, 2}, colours.Codes.Select(Function(c) c.CodeNumber).OrderBy(Function(n) n))
            Assert.Null(colours.GetCode(3))

            ' One code is renamed and a new code 3 is added outside the entity. ReloadCodes
            ' updates the existing Green instance in place and adds code 3.
            m_Sql.Execute("UPDATE TestCode SET Name = 'Lime' WHERE DomainNumber = 7 AND CodeNumber = 2; INSERT INTO TestCode (DomainNumber, CodeNumber, Name, Active) VALUES (7, 3, 'Blue', 1)")
            Dim green = colours.GetCode(2)
            colours.ReloadCodes(conn)
            Assert.Same(green, colours.GetCode(2))
            Assert.Equal("Lime", green.Name)
            Assert.Equal("Blue", colours.GetCode(3).Name)

            colours.Name = "Colors"
            green.Name = "Olive"
            ' Saving the domain writes its own row and then its changed code, two rows in all.
            ' EndSaveEntity on the domain also settles the code's state.
            Assert.Equal(2, colours.SaveEntity(conn))
            colours.EndSaveEntity()
            Assert.Equal(IPersistenceState.PersistenceStateEnum.Unchanged, green.PersistenceState)
            Assert.Equal("Colors", CStr(Scalar(conn, "SELECT Name FROM TestDomain WHERE DomainNumber = 7")))
            Assert.Equal("Olive", CStr(Scalar(conn, "SELECT Name FROM TestCode WHERE DomainNumber = 7 AND CodeNumber = 2")))
        End Using
        ' The test expects DomainNumber of a TestDomain that was never loaded to throw
        ' NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() New TestDomain().DomainNumber)
    End Sub
    <Fact>
    Public Sub E12_NestedSqlLoadBuilderLoadsOnItsOwnConnectionAndReloadsIntoAList()
        m_Sql.Execute("INSERT INTO Widget (ID, Name, Price, Active) VALUES (141, 'Lever', 1.5, 1), (142, 'Spring', 2.5, 1)")
        Dim connectivity = m_Sql.GetConnectivity()
        ' This builder is given a connectivity, not a connection, and opens its own. Run one after
        ' another or in parallel, it returns the same two rows.
        Dim widgets = Widget.LoadWithOlderBuilder(connectivity, inParallel:=False).OrderBy(Function(w) w.ID).ToList
        Assert.Equal({"Lever", "Spring"}, widgets.Select(Function(w) w.Name))
        Assert.Equal(1.5D, widgets(0).Price)
        Assert.Equal(2, Widget.LoadWithOlderBuilder(connectivity, inParallel:=True).Count)

        m_Sql.Execute("UPDATE Widget SET Name = 'Long lever' WHERE ID = 141; DELETE FROM Widget WHERE ID = 142; INSERT INTO Widget (ID, Name, Price, Active) VALUES (143, 'Cam', 3, 1)")
        ' Reloading into the list drops 142, which is gone from the table, adds 143, and refreshes
        ' 141 in the same instance.
        Dim list As New BusinessEntityCollection(Of Widget)(widgets)
        Widget.LoadWithOlderBuilder(connectivity, inParallel:=False, reloadInto:=list)
        Assert.Equal({141, 143}, list.Select(Function(w) w.ID).OrderBy(Function(id) id))
        Assert.Same(widgets(0), list.Single(Function(w) w.ID = 141))
        Assert.Equal("Long lever", widgets(0).Name)
        ' Every widget is removed from the list. Although rows 141 and 143 still exist, the next
        ' reload adds nothing back.
        For Each deleted In list.ToList
            list.Remove(deleted)
        Next
        Widget.LoadWithOlderBuilder(connectivity, inParallel:=False, reloadInto:=list)
        Assert.Empty(list)
    End Sub

    ''' <summary>Writes widgets with their row versions, given as (ID, name, version) triples.</summary>
    Private Sub SetVersions(conn As SqlConnection, ParamArray values() As Object)
        ' Values are read in steps of three. A length that is not a multiple of 3 runs past the
        ' end of the array.
        For i = 0 To values.Length - 1 Step 3
            Using cmd As New SqlCommand("DELETE FROM Widget WHERE ID = @ID; INSERT INTO Widget (ID, Name, Price, Active, DataVersion) VALUES (@ID, @Name, 1, 1, @Version)", conn)
                cmd.Parameters.AddWithValue("@ID", values(i))
                cmd.Parameters.AddWithValue("@Name", values(i + 1))
                ' The version is written as 8 bytes. BitConverter gives them in the host's byte
                ' order, and Reverse puts the most significant byte first on a little-endian host,
                ' so 1 becomes seven zero bytes followed by 01.
                cmd.Parameters.AddWithValue("@Version", BitConverter.GetBytes(CULng(values(i + 2))).Reverse.ToArray)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    <Fact>
    Public Sub E12_NewSqlLoadBuilderMergesAndSkipsALoadWhenTheDataVersionIsUnchanged()
        ' The Replace adds a rowversion column right after Active. It only takes effect if
        ' CREATE_TABLE contains that exact text.
        m_Sql.Execute("IF OBJECT_ID(N'dbo.Widget', N'U') IS NOT NULL DROP TABLE [dbo].[Widget]; " & Widget.CREATE_TABLE.Replace("[Active] [bit] NOT NULL", "[Active] [bit] NOT NULL, [DataVersion] rowversion"))
        Using conn = Open()
            SetVersions(conn, 151, "Pin", 1, 152, "Clip", 2)
            Dim collection As New BusinessEntityCollection(Of Widget)
            ' The first load into an empty collection returns both rows.
            Assert.Equal(2, Widget.LoadWithNewBuilder(conn, collection).Count)
            Assert.Equal({"Pin", "Clip"}, collection.OrderBy(Function(w) w.ID).Select(Function(w) w.Name))
            ' Nothing comes back when no row's data version has changed since the last load, so
            ' the load was skipped.
            Assert.Null(Widget.LoadWithNewBuilder(conn, collection))

            ' Rewriting 151 with version 3 changes the data version. The next load therefore runs
            ' and merges Big pin into the same instance without adding a duplicate.
            SetVersions(conn, 151, "Big pin", 3)
            Dim pin = collection.Single(Function(w) w.ID = 151)
            Widget.LoadWithNewBuilder(conn, collection)
            Assert.Same(pin, collection.Single(Function(w) w.ID = 151))
            Assert.Equal("Big pin", pin.Name)
            Assert.Equal(2, collection.Count)
        End Using
    End Sub
    <Fact>
    Public Sub Q4_LinkTableReferencesAreInsertedOnceAndDeleted()
        m_Sql.Execute("IF OBJECT_ID(N'WidgetLink') IS NOT NULL DROP TABLE WidgetLink; CREATE TABLE WidgetLink (OwnerID uniqueidentifier NOT NULL, PartID uniqueidentifier NOT NULL)")
        Dim owner = Guid.NewGuid, part = Guid.NewGuid
        Using conn = Open()
            ' The first insert of a pair returns 1, and the same pair again returns less than 1,
            ' so it is stored once. A new part for the same owner counts as a new pair.
            Assert.Equal(1, SaveCreatedReference("WidgetLink", "OwnerID", owner, "PartID", part, conn))
            Assert.True(SaveCreatedReference("WidgetLink", "OwnerID", owner, "PartID", part, conn) < 1)
            Assert.Equal(1, SaveCreatedReference("WidgetLink", "OwnerID", owner, "PartID", Guid.NewGuid, conn))
            ' Deleting the pair returns 1 and a second delete finds nothing, so only the owner's
            ' other pair is left.
            Assert.Equal(1, SaveDeletedReference("WidgetLink", "OwnerID", owner, "PartID", part, conn))
            Assert.True(SaveDeletedReference("WidgetLink", "OwnerID", owner, "PartID", part, conn) < 1)
            Assert.Equal(1, CInt(Scalar(conn, "SELECT COUNT(*) FROM WidgetLink")))
        End Using
    End Sub

    <Fact>
    Public Sub Q5_ReaderExtensionsReadNullsByDescriptorAndWriteCsv()
        ' The first name holds double quotes and a comma to exercise CSV quoting, and its Made is
        ' NULL.
        m_Sql.Execute("INSERT INTO Widget (ID, Name, Price, Made, Active) VALUES (171, 'Quote ""a"", b', 2.5, NULL, 1), (172, 'Plain', 3, '2026-01-02', 0)")
        Using conn = Open()
            Using cmd As New SqlCommand("SELECT ID, Name, Made, Active FROM Widget WHERE ID > 170 ORDER BY ID", conn)
                Using reader = cmd.ExecuteReader()
                    ' The descriptor is resolved to its column's position in the result: 2 for
                    ' Made.
                    Assert.Equal(2, reader.GetOrdinal(Widget.MadeDescriptor))
                    reader.Read()
                    Assert.Null(reader.GetNullableDateTime(2))
                    ' For the NULL Made, the nullable reader gives Nothing and the default
                    ' overloads give their fallback. Non-null columns come through as values.
                    Assert.Equal(#2000-01-01#, reader.GetDateTime(2, #2000-01-01#))
                    Assert.True(reader.GetNullableBoolean(3))
                    Assert.Equal(171, reader.GetNullableInt32(0))
                    Assert.Equal("fallback", reader.GetNullableString(2, "fallback"))
                End Using
                Using reader = cmd.ExecuteReader()
                    ' With a header line and a comma separator, the quoted name has its inner
                    ' quotes doubled and is wrapped in quotes. The NULL Made becomes an empty
                    ' field, hence the ",,". The header plus two rows make 3 lines.
                    Dim csv = reader.ToCSV(True, ",")
                    Dim lines = csv.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                    Assert.Equal("ID,Name,Made,Active", lines(0))
                    Assert.StartsWith("171,""Quote """"a"""", b"",,", lines(1))
                    Assert.Equal(3, lines.Length)
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Q7_LateLoadHelperLoadsOnceOnItsOwnConnectionOrTheOneGiven()
        m_Sql.Execute("INSERT INTO Widget (ID, Name, Price, Active) VALUES (181, 'Owner', 1, 1), (182, 'Part', 2, 1)")
        Dim connectivity = m_Sql.GetConnectivity()
        ' The loader ignores the cancellation token and loads every widget.
        Dim loadAll As Func(Of SqlConnection, SqlTransaction, Threading.CancellationToken, IEnumerable(Of Widget)) = Function(c, t, token) Widget.GetWidgetLoadBuilder().Load(c, t)
        Dim owner As Widget
        Using conn = Open()
            owner = Widget.LoadAll(conn).Single(Function(w) w.ID = 181)
        End Using

        Dim part As Widget = Nothing
        ' The first call runs the loader, sets part and returns True. The second returns False now
        ' that part is set.
        Assert.True(EnsureObjectIsLateLoaded(Of Widget)(owner, Function(c, t, token) loadAll(c, t, token).Single(Function(w) w.ID = 182), part, Widget.NameDescriptor, connectivity))
        Assert.Equal("Part", part.Name)
        Assert.False(EnsureObjectIsLateLoaded(Of Widget)(owner, Function(c, t, token) Nothing, part, Widget.NameDescriptor, connectivity))

        Dim collection As BusinessEntityCollection(Of Widget) = Nothing
        ' The collection and persisted-list variants start from Nothing, create their container
        ' and fill it with both widgets.
        Assert.True(EnsureCollectionIsLateLoaded(Of Widget, BusinessEntityCollection(Of Widget))(owner, loadAll, collection, Widget.NameDescriptor, connectivity))
        Assert.Equal(2, collection.Count)
        Dim persisted As WidgetPersistedList = Nothing
        Assert.True(EnsurePersistedListIsLateLoaded(Of Widget, WidgetPersistedList)(owner, loadAll, persisted, Widget.NameDescriptor, connectivity))
        Assert.Equal(2, persisted.Count)
        Using conn = Open()
            Dim list As List(Of Widget) = Nothing
            ' This overload is handed an open connection to load on.
            Assert.True(EnsureListIsLateLoaded(Of Widget, List(Of Widget))(owner, loadAll, list, Widget.NameDescriptor, connectivity, conn))
            Assert.Equal(2, list.Count)
        End Using

        Dim unsaved As New Widget(183, "New", 1D)
        Dim none As List(Of Widget) = Nothing
        ' The owner is new and unsaved, and the loader would throw if called. The helper still
        ' returns True and an empty list.
        Assert.True(EnsureListIsLateLoaded(Of Widget, List(Of Widget))(unsaved, Function(c, t, token)
                                                                                        Throw New InvalidOperationException()
                                                                                    End Function, none, Widget.NameDescriptor, connectivity))
        Assert.Empty(none)
    End Sub
End Class

Public Class WidgetPersistedList
    Inherits PersistedList(Of Widget, List(Of Widget))
    Public Sub New()
        ' The base is given a new empty List(Of Widget) as its store.
        MyBase.New(New List(Of Widget))
    End Sub
End Class
