Imports System.Text

Public Class HelperTests

    <Fact>
    Public Sub H1_StringExtensionsAndCsStrings()
        ' The ellipsis counts toward the limit: 5 kept characters plus "..." gives 8.
        Assert.Equal("Hello...", "Hello world".LeftWithElispis(8))
        ' Inserts a space before each capital letter after the first.
        Assert.Equal("Order Line Item", "OrderLineItem".ToSpaceSeperatedPascalCaseString())
        ' A semicolon-separated list is valid only when every address in it is valid, so one bad
        ' entry makes the whole string fail.
        Assert.True("a@b.com;c@d.org".IsValidEmailAddress())
        Assert.False("a@b.com;nope".IsValidEmailAddress())
        Assert.Equal("ababab", "ab".Repeat(3))
        ' The last argument caps how many occurrences are replaced: 2 replaces both spaces, while
        ' 1 replaces only the first.
        Assert.Equal("x-y-z", New StringBuilder("x y z").ReplaceFirst(" ", "-", 2).ToString())
        Assert.Equal("x-y z", New StringBuilder("x y z").ReplaceFirst(" ", "-", 1).ToString())
        Dim pairs = {New Integer() {1, 23}, New Integer() {12, 3}, New Integer() {23, 1}}
        ' {1,23} and {23,1} fall into one group whose last member is index 2. {12,3} concatenates
        ' to the same digits as {1,23} yet stays in its own group at index 1. Groups appear in
        ' order of first occurrence.
        Assert.Equal({2, 1}, pairs.GroupByHash(Function(p) p).Select(Function(g) Array.IndexOf(pairs, g.Last)))
        ' Only the length is checked, because the content is random.
        Assert.Equal(12, CsStrings.GetRandomString(12).Length)
    End Sub

End Class

Public Class DataHelperTests

    <Fact>
    Public Sub Q3_SqlValuesAsTextAndParametersFromDescriptors()
        ' Saves the thread culture so the Finally block restores it even when an assert fails.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, yet the SQL text must still use a point.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("1.5", 1.5D.GetSqlValueAsString())
            Assert.Equal("2.25", 2.25F.GetSqlValueAsString())
            ' th-TH uses the Thai Buddhist calendar by default, so the date must be formatted
            ' independently of culture to keep the Gregorian year.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
            Assert.Equal("CAST('2026-01-02T00:00:00.000' AS DateTime)", #2026-01-02#.GetSqlValueAsString())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Single quotes inside the value are doubled, and the whole value is wrapped in quotes.
        Assert.Equal("'it''s'", "it's".GetSqlValueAsString())
        Assert.Equal("NULL", CType(Nothing, String).GetSqlValueAsString())
        Assert.Equal("CAST('True' AS BIT)", True.GetSqlValueAsString())
        ' Milliseconds are written as three digits, so 6 becomes .006.
        Assert.Equal("CAST('2026-01-02T03:04:05.006' AS DateTime)", New Date(2026, 1, 2, 3, 4, 5, 6).GetSqlValueAsString())
        ' Long is not among the handled types and raises ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() 5L.GetSqlValueAsString())

        ' The parameter name is "@" plus the descriptor name, and Scale is copied from the
        ' descriptor.
        Dim descriptor As New BusinessEntityPropertyDescriptor("Amount", SqlDbType.Decimal) With {.Precision = 10, .Scale = 3}
        Dim parameter = CreateNewSqlParameter(descriptor, 1.25D)
        Assert.Equal("@Amount", parameter.ParameterName)
        Assert.Equal(CByte(3), parameter.Scale)
        ' A descriptor built from a name alone carries no SQL type, and creating a parameter from
        ' it must throw.
        Assert.Throws(Of ArgumentException)(Sub() CreateNewSqlParameter(New BusinessEntityPropertyDescriptor("Plain")))
        Dim command As New Data.SqlClient.SqlCommand
        ' AddDescriptor returns the new parameter so Value can be set inline, and MaxLength
        ' becomes the parameter's Size.
        command.Parameters.AddDescriptor(New BusinessEntityPropertyDescriptor("Name", SqlDbType.NVarChar) With {.MaxLength = 20}).Value = "x"
        Assert.Equal(20, command.Parameters("@Name").Size)
        ' Whitespace-only strings, Date.MinValue, Integer.MinValue and Guid.Empty count as "no
        ' value" and map to DBNull. Other values such as 7 pass through unchanged.
        Assert.Equal(DBNull.Value, DBNullString("  "))
        Assert.Equal(DBNull.Value, DBNullDateTime(Date.MinValue))
        Assert.Equal(DBNull.Value, DBNullInt32(Integer.MinValue))
        Assert.Equal(7, DBNullInt32(7))
        Assert.Equal(DBNull.Value, DBNullGuid(Guid.Empty))
    End Sub

End Class

Public Class MoreHelperTests

    <Fact>
    Public Sub H2_DateExtensionsCountWeekdays()
        Dim friday = #2026-12-11 09:30#
        ' One weekday after Friday skips the weekend to Monday and keeps the time of day. Minus
        ' one goes back to Thursday.
        Assert.Equal(#2026-12-14 09:30#, friday.AddWeekDays(1))
        Assert.Equal(#2026-12-10 09:30#, friday.AddWeekDays(-1))
        Assert.Equal(1, friday.DifferenceInWeekDays(#2026-12-14#))
        ' Swapping the arguments flips the sign of the difference.
        Assert.Equal(-1, #2026-12-14#.DifferenceInWeekDays(friday))
        Assert.True(#2026-12-12#.IsWeekend())
        Assert.True(friday.IsWeekday())
        ' The bounds are given high first and still match, so their order does not matter.
        Assert.True(friday.Between(#2026-12-12#, #2026-12-10#))
        ' EndOfDay is one tick before the next midnight.
        Assert.Equal(#2026-12-12#.AddTicks(-1), friday.EndOfDay())
        Assert.Equal(friday, friday.GetGreater(#2026-01-01#))
        Assert.Equal(#2026-01-01#, friday.GetLesser(#2026-01-01#))
    End Sub

    ''' <summary>
    ''' Red carries a Description attribute; Green has none and falls back to its name.
    ''' </summary>
    Public Enum Colour
        <ComponentModel.Description("Bright red")> Red
        Green
    End Enum

    <Fact>
    Public Sub H3_EnumDescriptionsAndGatewayFlags()
        Assert.Equal("Bright red", Colour.Red.GetDescriptionOrDefault())
        Assert.Equal("Green", Colour.Green.GetDescriptionOrDefault())
        Dim gateways = GatewayApplicationEnum.Databuild
        ' Add and Remove change the variable itself, as the later asserts on gateways show.
        gateways.Add(GatewayApplicationEnum.SapEcmZaldatec)
        Assert.True(gateways.Contains(GatewayApplicationEnum.SapEcmZaldatec))
        gateways.Remove(GatewayApplicationEnum.Databuild)
        Assert.Equal(GatewayApplicationEnum.SapEcmZaldatec, gateways)
        ' Contains with a combined value needs every flag to be set, so it is False while only one
        ' of the two remains.
        Assert.False(gateways.Contains(GatewayApplicationEnum.Databuild Or GatewayApplicationEnum.SapEcmZaldatec))
        ' A combined value has no description of its own and yields Nothing.
        Assert.Null((GatewayApplicationEnum.Databuild Or GatewayApplicationEnum.SapEcmZaldatec).GetDescription())
    End Sub

    <Fact>
    Public Sub H4_FolderAndFileExtensions()
        ' The GUID keeps runs apart, and Delete(True) removes the folder together with its file.
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "H4" & Guid.NewGuid.ToString("N")))
        Try
            Assert.True(folder.IsEmpty())
            IO.File.WriteAllText(IO.Path.Combine(folder.FullName, "a.txt"), "a")
            Assert.False(folder.IsEmpty())
            Assert.True(New IO.FileInfo(IO.Path.Combine(folder.FullName, "a.txt")).ExistsWithTimeout())
            Assert.False(New IO.FileInfo(IO.Path.Combine(folder.FullName, "b.txt")).ExistsWithTimeout())
            Assert.False(folder.IsFullPathTooLong())
            ' For a short path, the raw full path equals FullName.
            Assert.Equal(folder.FullName, folder.GetRawFullPath())
        Finally
            folder.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub H5_CollectionExtensions()
        Dim seen As New List(Of Integer)
        ' ForEach runs the action on each item and passes the items through in order.
        Assert.Equal({1, 2}, {1, 2}.ForEach(Sub(i) seen.Add(i)).ToList)
        Assert.Equal({1, 2}, seen)
        ' A Nothing sequence counts as empty instead of throwing.
        Assert.True(CType(Nothing, IEnumerable(Of Integer)).IsNullOrEmpty())
        Assert.True({1, 3}.IsSubsetOf({3, 2, 1}))
        Assert.False({1, 4}.IsSubsetOf({3, 2, 1}))
        Assert.Equal("c, b, a", {"a", "c", "b"}.ToCommaSeperatedStringDescending(Function(s) s))
        ' Ordering uses the string key, so "10" sorts before "9".
        Assert.Equal("1, 10, 9", {9, 10, 1}.ToCommaSeperatedStringAscending(Function(i) i.ToString))
        ' Keeps the first sequence, then adds items from the second only when their key is new.
        ' "bb" is dropped because length 2 is already taken, "ccc" is added, and "b" is a
        ' duplicate.
        Assert.Equal({"ab", "b", "ccc"}, {"ab", "b"}.DistinctUnion({"bb", "ccc", "b"}, Function(s) s.Length).ToList)
        ' Population deviation: the mean is 5, the squared deviations sum to 32, 32/8 = 4, and its
        ' square root is 2.
        Assert.Equal(2D, {2D, 4D, 4D, 4D, 5D, 5D, 7D, 9D}.StandardDeviation())
        Assert.Equal(3, {"x", "yy", "zzz"}.ToConcurrentDictionary(Function(s) s.Length)(3).Length)
        Dim list As IList(Of Integer) = New List(Of Integer)
        list.AddRange({5, 6})
        Dim indexes As New List(Of Integer)
        ' The action gets the value and its index: 5×10+0 = 50 and 6×10+1 = 61.
        list.ForEachWithIndex(Sub(v, i) indexes.Add(v * 10 + i))
        Assert.Equal({50, 61}, indexes)
        Dim dictionary As IDictionary(Of String, Integer) = New Dictionary(Of String, Integer) From {{"a", 1}}
        Assert.Equal(1, dictionary.GetValueOrDefault("a"))
        ' A missing key yields the default of Integer, which is 0.
        Assert.Equal(0, dictionary.GetValueOrDefault("b"))
        Dim byKey As IDictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {{1, "one"}}
        ' A Nothing nullable key returns Nothing without any lookup.
        Assert.Null(byKey.GetValueOrDefault(CType(Nothing, Integer?)))
        Assert.True(CType(New List(Of String), ICollection(Of String)).IsNullOrEmpty())
    End Sub

    <Fact>
    Public Sub H6_ComparerUsesOneKindOfFunction()
        Dim byLength As New CustomisableEqualityComparer(Of String) With {.ValueEqualsFunction = Function(x, y) x.Length = y.Length, .GetHashCodeFunction = Function(s) s.Length}
        Assert.True(byLength.Equals("ab", "cd"))
        ' The length lambda would throw on Nothing, so this passing shows the null check happens
        ' before the lambda is called.
        Assert.False(byLength.Equals("ab", Nothing))
        Assert.True(byLength.Equals(Nothing, Nothing))
        ' Distinct keeps the first string of each length, so "cd" is dropped.
        Assert.Equal({"ab", "c"}, {"ab", "cd", "c"}.Distinct(byLength))
        ' Setting EqualsFunction once ValueEqualsFunction is set must throw
        ' InvalidOperationException; only one kind of equality function may be set.
        Assert.Throws(Of InvalidOperationException)(Sub() byLength.EqualsFunction = Function(x, y) True)
    End Sub

    <Fact>
    Public Sub H7_ObjectTypeNumberAndDescriptorHelpers()
        Dim person As New Person
        Assert.Same(person, person.GetSelf())
        ' AsType returns the same reference when the cast fits and Nothing otherwise.
        Assert.Same(person, ObjectExtensions.AsType(Of BusinessEntityBase)(person))
        Assert.Null(ObjectExtensions.AsType(Of String)(person))
        Assert.True(GetType(Decimal).IsNumber())
        Assert.True(GetType(Integer?).IsNumber())
        Assert.False(GetType(String).IsNumber())
        Assert.Equal(GetType(Integer), GetType(Integer?).GetNonNullableType())
        ' 11, 12, 13 and 111 take "th" even though they end in 1, 2 or 3, while 21 takes "st".
        Assert.Equal({"1st", "2nd", "3rd", "4th", "11th", "12th", "13th", "21st", "111th"}, {1, 2, 3, 4, 11, 12, 13, 21, 111}.Select(Function(i) i.ToStringWithSuffix()))
        Dim parsed As Integer?
        Assert.True(parsed.TryParse("42"))
        Assert.Equal(42, parsed)
        ' A failed parse returns False and leaves the earlier value 42 in place.
        Assert.False(parsed.TryParse("forty"))
        Assert.Equal(42, parsed)
        Dim descriptor = ComponentModel.TypeDescriptor.GetProperties(GetType(Person))("Name")
        Assert.Equal("Name", descriptor.GetDefinedPropertyName())
    End Sub

    <Fact>
    Public Sub Q1_WhereBuilderGroupsConditionsAndParameters()
        Dim builder As New SqlWhereBuilder
        ' Where opens the first group, and And joins a condition inside it. Each value gets an
        ' @p-prefixed parameter, while IS NULL gets none.
        builder.Where(Person.AgeDescriptor, Op.E, 30).And(Person.NameDescriptor, NullOp.IsNull)
        ' OrWhere and AndWhere start new parenthesised groups joined by OR or AND. A nested Group
        ' adds a second pair of parentheses.
        builder.OrWhere(builder.Group("x = 1").Or("y = 2"))
        builder.AndWhere("[Email]", Op.NE, "a@b.c")
        Dim text = builder.Parse()
        Assert.Matches("^WHERE \(\[Age\]= @p\S+ AND \[Name\]IS NULL\) OR \(\(x = 1 OR y = 2\)\) AND \(\[Email\]!= @p\S+\)$", text)
        Dim parameters = builder.GetWhereParameters().ToList
        ' Parameter values come back in the order their conditions were added.
        Assert.Equal({CObj(30), "a@b.c"}, parameters.Select(Function(p) p.Value))
        Assert.Contains(parameters(0).ParameterName, text)
        ' Where a second time, or AndWhere before any Where, must throw.
        Assert.Throws(Of Exception)(Function() builder.Where("z = 3"))
        Assert.Throws(Of Exception)(Function() New SqlWhereBuilder().AndWhere("z = 3"))
        ' An empty builder yields an empty string with no WHERE keyword.
        Assert.Equal(String.Empty, New SqlWhereBuilder().Parse())
        Dim direct As New SqlWhereBuilder
        direct.Where(New SqlWhereBuilder.SqlWhereComponent("a = 1", direct).Or("b = 2"))
        Assert.Equal("WHERE ((a = 1 OR b = 2))", direct.Parse())
    End Sub

    <Fact>
    Public Sub Q2_QueryBuilderJoinsQueriesAndParameters()
        Dim queries As New SqlQueryBuilder
        queries.AddQuery("SELECT 1")
        queries.AddQuery("SELECT @Two")
        queries.AddParameter("@Two", 2)
        Dim text As New Text.StringBuilder
        ' With ";" and False, the last query gets no separator, but every query still ends with
        ' Environment.NewLine. The default call also terminates the last query with ";".
        queries.AppendQueries(text, ";"c, False)
        Assert.Equal("SELECT 1;" & Environment.NewLine & "SELECT @Two" & Environment.NewLine, text.ToString)
        text.Clear()
        queries.AppendQueries(text)
        Assert.EndsWith("SELECT @Two;" & Environment.NewLine, text.ToString)
        Assert.Equal(2, queries.GetQueryParameters().Single().Value)
        Dim twice As New SqlQueryBuilder
        twice.AddQuery("SELECT 1")
        ' Adding identical query text twice is accepted; only the start of the joined output is
        ' checked.
        twice.AddQuery("SELECT 1")
        text.Clear()
        twice.AppendQueries(text, ";"c, False)
        Assert.StartsWith("SELECT 1;", text.ToString)
    End Sub

End Class
