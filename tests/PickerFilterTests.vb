Imports System.ComponentModel

Public Class PickerFilterTests

    ''' <summary>
    ''' Wraps a Person and a Widget in one bindable entity and adds one computed property, "Label",
    ''' on top of the wrapped ones.
    ''' </summary>
    Public Class PersonWidget
        Inherits DynamicEntity(Of Person, Widget)
        Protected Overrides Function GetDynamicPropertyDescriptors() As IEnumerable(Of PropertyDescriptor)
            ' The getter casts the owner back to PersonWidget and joins both names with a slash,
            ' so a widget named "Bolt" gives "<person name>/Bolt". No setter is given, and the
            ' test expects that to show as IsReadOnly.
            Return {New DynamicPropertyDescriptor("Label", GetType(String)) With {
                .GetValueFunction = Function(o) DirectCast(o, PersonWidget).Entity1.Name & "/" & DirectCast(o, PersonWidget).Entity2.Name}}
        End Function
    End Class

    <Fact>
    Public Sub L4_DynamicEntityShowsWrappedAndDynamicProperties()
        Dim person As New Person With {.Name = "Al"}
        Dim entity As New PersonWidget With {.Entity1 = person, .Entity2 = New Widget(1, "Bolt", 2.5D)}
        ' Wrapped properties appear under the wrapped type's name, an underscore and the property
        ' name, such as "Person_Name" and "Widget_Price", next to the dynamic "Label".
        Dim properties = TypeDescriptor.GetProperties(entity)
        Assert.Equal("Al", properties("Person_Name").GetValue(entity))
        Assert.Equal(2.5D, properties("Widget_Price").GetValue(entity))
        Assert.Equal("Al/Bolt", properties("Label").GetValue(entity))
        Assert.True(properties("Label").IsReadOnly)
        ' Setting through the descriptor writes to the wrapped Person object itself, so the new
        ' name shows on the person variable.
        properties("Person_Name").SetValue(entity, "Bo")
        Assert.Equal("Bo", person.Name)
        ' The conversion to Person is expected to return the very instance that was assigned to
        ' Entity1.
        Assert.Same(person, CType(entity, Person))
        ' Clearing the name makes validation fail. The test expects an error that mentions "Name"
        ' and a warning on "Nickname" but none on "Name", so errors and warnings are tracked
        ' apart, per property.
        person.Name = Nothing
        entity.Validate()
        Assert.True(entity.HasErrors)
        Assert.Contains("Name", entity.Error)
        Assert.True(entity.HasWarning("Nickname"))
        Assert.False(entity.HasWarning("Name"))

        ' The binding list must publish the same composite property set as TypeDescriptor,
        ' including "Widget_Name" and "Label". It must also hold the original item, not a wrapper.
        Dim list = {entity}.ToDynamicEntityBindingList()
        Dim itemProperties = list.GetItemProperties(Nothing)
        Assert.NotNull(itemProperties.Find("Widget_Name", False))
        Assert.NotNull(itemProperties.Find("Label", False))
        Assert.Same(entity, list.Single())
        ' The Shared helper builds the "Person_Name" descriptor name from a prefix and a property
        ' descriptor, matching the names used above.
        Dim descriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor("Person", Person.NameDescriptor)
        Assert.Equal("Person_Name", descriptor.Name)
    End Sub

    ''' <summary>
    ''' Every filter built here belongs to the "Jobs" form in group 1; only the name and the
    ''' sequence vary.
    ''' </summary>
    Private Shared Function Filter(name As String, sequence As Integer) As CsStoredFilter
        Return New CsStoredFilter With {.FilterName = name, .FilterGroup = 1, .Sequence = sequence, .FormName = "Jobs"}
    End Function

    <Fact>
    Public Sub L6_StoredFiltersKeepOneDefaultAndTheirSequence()
        Dim filters As New CsStoredFilterCollection
        Dim first = Filter("First", 1), second = Filter("Second", 2), third = Filter("Third", 3)
        filters.AddRange({first, second, third})
        ' Marking a second filter as default clears the flag on the first, so the collection holds
        ' at most one default.
        first.IsDefaultFilter = True
        second.IsDefaultFilter = True
        Assert.False(first.IsDefaultFilter)
        Assert.True(second.IsDefaultFilter)
        ' Before ApplySort, MoveUp is expected to return Nothing and change nothing.
        Assert.Null(filters.MoveUp(third))
        filters.ApplySort(CsStoredFilter.SequenceDescriptor.Name, ListSortDirection.Ascending)
        Assert.True(filters.IsSortedBySequenceAscending())
        ' After an ascending sort, MoveUp swaps the filter with its predecessor and returns that
        ' predecessor: third goes from 3 to 2 and second from 2 to 3.
        Assert.Same(second, filters.MoveUp(third))
        Assert.Equal(2, third.Sequence)
        Assert.Equal(3, second.Sequence)
        Assert.True(filters.IsLastInSequence(second))
        Assert.True(filters.IsFirstInSequence(first))
        ' The next free number is one past the highest sequence: 3 gives 4.
        Assert.Equal(4, filters.GetNextSequenceNumber())
        first.Sequence = 10
        ' Resequence renumbers from 1 in current order without gaps. With third at 2, second at 3
        ' and first at 10, they become 1, 2 and 3.
        filters.Resequence()
        Assert.Equal({1, 2, 3}, {third.Sequence, second.Sequence, first.Sequence})
        Assert.Equal("First", first.GetAlias())
        ' An empty GUID is refused as a stored filter ID.
        Assert.Throws(Of ArgumentException)(Sub() first.StoredFilterID = Guid.Empty)

        ' A control entry records one control property's value. Its FilterCollection holds
        ' per-item values keyed by ItemIdentifier, and each item points back to its control.
        Dim control As New CsStoredFilterControl With {.StoredFilter = first, .ControlName = "Status", .ControlProperty = "Checked", .PropertyValue = True}
        control.FilterCollection.Add(New CsStoredFilterCollectionItem With {.StoredFilterControl = control, .ItemIdentifier = 3, .ItemProperty = "Selected", .PropertyValue = True})
        first.FilterControls.Add(control)
        Assert.Equal(1, first.FilterControls.Single().FilterCollection.Count)
        ' A quick filter refers to a stored filter by ID; creating one does not mark the stored
        ' filter as a quick filter.
        Dim quick As New CsQuickFilter With {.StoredFilterID = first.StoredFilterID, .QuickFilterOwnerID = Guid.NewGuid, .FormName = "Jobs", .FilterName = "First"}
        Assert.Equal(first.StoredFilterID, quick.StoredFilterID)
        Assert.False(first.IsQuickFilter)
    End Sub

    <Fact>
    Public Sub L7_DateRangesFollowToday()
        ' Relative ranges follow Date.Today, so the expected values are built from today as well.
        Dim thisMonth As New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.ThisPeriod, .PeriodType = DateRangePickerState.PeriodEnum.Month}
        Dim firstOfMonth = New Date(Date.Today.Year, Date.Today.Month, 1)
        Assert.Equal(firstOfMonth, thisMonth.StartDate.Value)
        ' The end of "this month" is the last moment of its last day, so that date plus one day is
        ' the first of the next month.
        Assert.Equal(firstOfMonth.AddMonths(1).Date, thisMonth.EndDate.Value.Date.AddDays(1))
        Assert.Equal("This Month", thisMonth.FriendlyDescription)
        Dim lastWeek As New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.WithinTheLastPeriod, .PeriodType = DateRangePickerState.PeriodEnum.Day, .PeriodDuration = 7}
        ' "Within the last 7 days" starts at today's midnight minus 7 days.
        Assert.Equal(Date.Today.AddDays(-7), lastWeek.StartDate.Value)
        ' An open-ended range has a start but no EndDate, and AfterToday starts tomorrow.
        Dim onOrAfter As New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.OnOrAfterToday}
        Assert.Equal(Date.Today, onOrAfter.StartDate.Value)
        Assert.Null(onOrAfter.EndDate)
        Assert.Equal("On or After Today", onOrAfter.FriendlyDescription)
        Assert.Equal(Date.Today.AddDays(1), New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.AfterToday}.StartDate.Value)
        ' Six hours before today's midnight is yesterday evening, which BeforeToday accepts.
        Assert.True(New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.BeforeToday}.IsValidDate(Date.Today.AddHours(-6)))

        ' A fixed range moves Date1 back to midnight and Date2 forward to just before the end of
        ' its day, so anything made late on the second date still falls inside.
        Dim between As New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.BetweenDateAndDate, .Date1 = #2026-02-03 10:00#, .Date2 = #2026-02-05 09:00#}
        Assert.Equal(#2026-02-03#, between.StartDate.Value)
        Assert.Equal(#2026-02-05#, between.EndDate.Value.Date)
        Assert.True(between.EndDate.Value.TimeOfDay > New TimeSpan(23, 59, 0))
        ' The bounds go into two "@p" parameters, not literal dates. NoEnteredDate becomes an IS
        ' NULL test, and an inactive state yields Nothing, which callers must handle.
        Dim query = between.GetSqlDateQuery("t.Made")
        Assert.Matches("^\(t\.Made >= @p\S+ AND t\.Made <= @p\S+\)$", query.SqlString)
        Assert.Equal(2, query.SqlParameters.Count)
        Assert.Equal("(t.Made IS NULL)", New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.NoEnteredDate}.GetSqlDateQuery("t.Made").SqlString)
        Assert.Null(New DateRangePickerState().GetSqlDateQuery("t.Made"))

        ' Serialise and Deserialise round-trip the range and Clone keeps its description.
        ' IncludeTimeComponent survives the round trip too.
        Dim copy = DateRangePickerState.Deserialise(DateRangePickerState.Serialise(between))
        Assert.Equal(between.StartDate, copy.StartDate)
        Assert.Equal(between.EndDate, copy.EndDate)
        Assert.Equal(between.FriendlyDescription, copy.FriendlyDescription)
        Assert.Equal(between.FriendlyDescription, DateRangePickerState.Clone(between).FriendlyDescription)
        Dim withTime As New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.WithinTheLastPeriod, .PeriodDuration = 1, .IncludeTimeComponent = True}
        Assert.True(DateRangePickerState.Deserialise(DateRangePickerState.Serialise(withTime)).IncludeTimeComponent)
    End Sub

    <Fact>
    Public Sub L8_NumberRangesValidateQueryDescribeAndRoundTrip()
        ' Between excludes both ends and accepts its bounds in either order. With 10 and 2, the
        ' value 5 passes while 10 and Nothing fail, and the SQL puts the smaller bound first.
        Dim between As New NumberRangePickerState With {.Active = True, .NumberRangeCondition = NumberRangePickerState.NumberRangeTypeEnum.Between, .PrimaryNumber = 10, .SecondaryNumber = 2}
        Assert.True(between.IsValidNumber(5))
        Assert.False(between.IsValidNumber(10))
        Assert.False(between.IsValidNumber(Nothing))
        Assert.Equal("(t.Size > 2 AND t.Size < 10)", between.GetSqlNumberQuery("t.Size").SqlString)
        ' Reverse negates the check and wraps the SQL in NOT, so 11, which lies outside the range,
        ' now passes.
        between.Reverse = True
        Assert.True(between.IsValidNumber(11))
        Assert.Equal("(NOT (t.Size > 2 AND t.Size < 10))", between.GetSqlNumberQuery("t.Size").SqlString)
        ' The "N1" format is used in the description; the SQL writes the number as a literal.
        Dim greater As New NumberRangePickerState With {.Active = True, .NumberRangeCondition = NumberRangePickerState.NumberRangeTypeEnum.GreaterThan, .PrimaryNumber = 1.5D, .Format = "N1"}
        Assert.Equal("(t.Size > 1.5)", greater.GetSqlNumberQuery("t.Size").SqlString)
        Assert.Equal("Greater Than 1.5", greater.FriendlyDescription)
        ' Blank accepts a missing value. A new, inactive state accepts any number and gives no
        ' SQL.
        Assert.True(New NumberRangePickerState With {.Active = True, .NumberRangeCondition = NumberRangePickerState.NumberRangeTypeEnum.Blank}.IsValidNumber(Nothing))
        Assert.True(New NumberRangePickerState().IsValidNumber(42))
        Assert.Null(New NumberRangePickerState().GetSqlNumberQuery("t.Size"))
        Dim copy = NumberRangePickerState.Deserialise(NumberRangePickerState.Serialise(between))
        Assert.True(copy.Reverse)
        Assert.Equal(between.GetSqlNumberQuery("x").SqlString, copy.GetSqlNumberQuery("x").SqlString)
        ' A whitespace string is refused with ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() NumberRangePickerState.Deserialise(" "))
    End Sub

End Class
