Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml
Imports FenvoRix.Foundation.DataGridViewRowsExporterEPPlus

Public Class ExportTests

    ''' <summary>
    ''' Combines a hyphen-free GUID with the temp folder so parallel runs never share a file name;
    ''' every caller deletes the file in a Finally block.
    ''' </summary>
    Private Shared Function TempFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & extension)
    End Function

    ''' <summary>
    ''' The three registrations fix the column order, which is why the header must read
    ''' "Name,Age,ContactEmail". The prefix argument is what turns the Email header into
    ''' ContactEmail.
    ''' </summary>
    Private Shared Function NewExporter() As CsvExporter(Of Person)
        Dim exporter As New CsvExporter(Of Person)
        exporter.AddExportFunction(Person.NameDescriptor, Function(p) p.Name)
        exporter.AddExportFunction(Person.AgeDescriptor, Function(p) CStr(p.Age))
        exporter.AddExportFunction(Person.EmailDescriptor, Function(p) p.Email, prefix:="Contact")
        Return exporter
    End Function

    ''' <summary>
    ''' Uses the same descriptors and the same "Contact" prefix as NewExporter, so the headers it
    ''' expects match the ones the exporter writes. ConstructorFunction supplies the empty Person
    ''' that each row's load actions then fill.
    ''' </summary>
    Private Shared Function NewImporter() As CsvImporter(Of Person)
        Dim importer As New CsvImporter(Of Person) With {.ConstructorFunction = Function() New Person}
        importer.AddLoadAction(Person.NameDescriptor, Sub(p, v) p.Name = v)
        ' CInt throws on text that is not numeric, so an Age cell must hold a whole number for the
        ' row to load.
        importer.AddLoadAction(Person.AgeDescriptor, Sub(p, v) p.Age = CInt(v))
        importer.AddLoadAction(Person.EmailDescriptor, Sub(p, v) p.Email = v, prefix:="Contact")
        Return importer
    End Function

    <Fact>
    Public Sub X1_X2_CsvWrittenByTheExporterReadsBackIntoEqualEntities()
        ' The first name holds a comma and the second holds embedded double quotes, so the round
        ' trip only matches if quoting and quote doubling are undone on read. The second person
        ' has no Email, and the comparison expects it to come back as Nothing as well.
        Dim people = {New Person With {.Name = "Ann, Jr", .Age = 30, .Email = "ann@example.com"}, New Person With {.Name = "Bob ""B""", .Age = 41}}
        Dim file = TempFile(".csv")
        Try
            NewExporter().GenerateCsvFile(people, file)
            ' The first three bytes must be the UTF-8 byte order mark.
            Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, IO.File.ReadAllBytes(file).Take(3).ToArray())
            ' TrimStart drops a leading byte order mark character, if one survives, before the
            ' header row is checked.
            Assert.StartsWith("Name,Age,ContactEmail", IO.File.ReadAllText(file).TrimStart(ChrW(&HFEFF)))
            Dim loaded = NewImporter().ReadCsvFile(file)
            ' Projecting to value tuples compares the entities by field values and order rather
            ' than by reference.
            Assert.Equal(people.Select(Function(p) (p.Name, p.Age, p.Email)), loaded.Select(Function(p) (p.Name, p.Age, p.Email)))

            ' Replaces the content with a column that no load action is registered for, while the
            ' values themselves are quoted normally.
            IO.File.WriteAllText(file, "Name,Height" & vbCrLf & """Cy"",""180""")
            Dim errorText As String = Nothing
            ' The overload with an error-text argument is expected to return Nothing instead of
            ' throwing. It puts the message in errorText, ending with Environment.NewLine.
            Assert.Null(NewImporter().ReadCsvFile(file, errorText))
            Assert.Equal("Cannot link column ""Height"" to a property." & Environment.NewLine, errorText)
        Finally
            IO.File.Delete(file)
        End Try
        ' An empty path must raise ArgumentNullException. This sits outside the Try because no
        ' file is created.
        Assert.Throws(Of ArgumentNullException)(Sub() NewExporter().GenerateCsvFile(people, ""))
    End Sub

    ''' <summary>
    ''' The XML below uses the element names Title and Retries, and the test expects them to map
    ''' onto these properties by name.
    ''' </summary>
    Public Class Settings
        Public Property Title As String
        Public Property Retries As Integer
    End Class

    <Fact>
    Public Sub X3_XmlFileDeserialises()
        Dim file = TempFile(".xml")
        Try
            IO.File.WriteAllText(file, "<Settings><Title>Main</Title><Retries>3</Retries></Settings>")
            Dim settings = XmlIo.DeserialiseObjectFromXml(Of Settings)(file)
            Assert.Equal("Main", settings.Title)
            Assert.Equal(3, settings.Retries)
            ' A root element other than Settings is expected to raise InvalidOperationException.
            IO.File.WriteAllText(file, "<Other/>")
            Assert.Throws(Of InvalidOperationException)(Function() XmlIo.DeserialiseObjectFromXml(Of Settings)(file))
        Finally
            IO.File.Delete(file)
        End Try
        ' The Finally block has deleted the file by now, so the same path must raise
        ' FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Function() XmlIo.DeserialiseObjectFromXml(Of Settings)(file))
    End Sub

    <Fact>
    Public Sub X4_RowsExportToAnXlsxThroughEPPlus()
        ' Each column's Index argument (0 to 4) decides its sheet position. The .NET format
        ' strings are expected to come out as Excel formats: N2 becomes "#,##0.00" and F2 becomes
        ' "0.00". Only Age passes True as its last argument.
        Dim columns As New List(Of ExcelColumnEPPlus) From {
            New DataPropertyNameExcelColumnEPPlus(Person.NameDescriptor, 0),
            New DataFunctionExcelColumnEPPlus(Of Person)("Age", GetType(Integer), "N0", 1, Function(p) p.Age, 80, True),
            New DataFunctionExcelColumnEPPlus(Of Person)("Rate", GetType(Decimal), "N2", 2, Function(p) CDec(p.Age), 80, False),
            New DataFunctionExcelColumnEPPlus(Of Person)("Quarter", GetType(Double), "F2", 3, Function(p) p.Age / 4, 80, False),
            New DataFunctionExcelColumnEPPlus(Of Person)("Tenth", GetType(Double), "0.0", 4, Function(p) p.Age / 4, 80, False)}
        Dim people = {New Person With {.Name = "Ann", .Age = 30}, New Person With {.Name = "Bob", .Age = 41}}
        ' Builds one cell per person per column. The SelectMany index i is the data row: person 0
        ' goes to sheet row 2 and person 1 to sheet row 3, because row 1 holds the headers. The
        ' expression i = 1 sets the first formatting flag only for the second person, which the
        ' asserts expect to be bold.
        Dim content = people.SelectMany(Function(p, i) columns.Select(Function(c) New ExcelCellEPPlus(Of Person)(p, c.DefaultCellStyle, New ExcelRowFormattingEPPlus(i = 1, False, Color.Empty, Color.LightYellow), i, c.Index))).ToList
        ' Passing showAfterGeneration False keeps the workbook from being opened. The call returns
        ' the path of the generated file.
        Dim file = ExportRowsToExcelEPPlus(columns, content, showAfterGeneration:=False)
        Try
            Using package As New ExcelPackage(New FileInfo(file))
                Dim sheet = package.Workbook.Worksheets.Single()
                Assert.Equal({"Name", "Age"}, {1, 2}.Select(Function(c) sheet.Cells(1, c).Text))
                Assert.Equal("Ann", sheet.Cells(2, 1).Value)
                Assert.Equal(41.0, Convert.ToDouble(sheet.Cells(3, 2).Value))
                Assert.Equal({"#,##0.00", "0.00", """""0"""".""""0"""""}, {3, 4, 5}.Select(Function(c) sheet.Cells(2, c).Style.Numberformat.Format))
                Assert.True(sheet.Cells(3, 1).Style.Font.Bold)
                Assert.False(sheet.Cells(2, 1).Style.Font.Bold)
            End Using
        Finally
            ' Clears the read-only attribute before deleting, because deleting a read-only file
            ' throws.
            Dim info As New FileInfo(file)
            info.IsReadOnly = False
            info.Delete()
        End Try
        ' Age has Index 1. It lands in sheet column 2 with the default start and in column 4 when
        ' startingColumnIndex is 3, so a column's position is the start plus its Index, with 1 as
        ' the default start.
        Dim shifted = ExportRowsToExcelEPPlus(columns, content, startingColumnIndex:=3, showAfterGeneration:=False)
        Try
            Using package As New ExcelPackage(New FileInfo(shifted))
                Dim sheet = package.Workbook.Worksheets.Single()
                Assert.Equal("Age", sheet.Cells(1, 4).Text)
                ' Column 2 stays empty in the shifted sheet and keeps the default width, while
                ' column 4 (Age) is expected to be resized.
                Assert.Equal(sheet.DefaultColWidth, sheet.Column(2).Width)
                Assert.NotEqual(sheet.DefaultColWidth, sheet.Column(4).Width)
            End Using
        Finally
            Dim info As New FileInfo(shifted)
            info.IsReadOnly = False
            info.Delete()
        End Try
        ' An empty cell list produces no file and returns Nothing.
        Assert.Null(ExportRowsToExcelEPPlus(columns, New List(Of ExcelCellEPPlus(Of Person)), showAfterGeneration:=False))
        ' Row positions are 1-based, so a starting row of 0 is rejected.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() ExportRowsToExcelEPPlus(columns, content, startingRowIndex:=0, showAfterGeneration:=False))
    End Sub

    ''' <summary>
    ''' Minimal project source with a fixed start and name. The asserts expect the name plus ".xml"
    ''' among the exported Name elements.
    ''' </summary>
    Private Class Project
        Implements IMicrosoftProjectDataSource
        Public Property Calendars As IEnumerable(Of IMsProjectCalendarDatasource) Implements IMicrosoftProjectDataSource.Calendars
        Public Property Tasks As IEnumerable(Of IMsProjectTaskDataSource) Implements IMicrosoftProjectDataSource.Tasks
        Public Property Resources As IEnumerable(Of IMsProjectResourceDataSource) Implements IMicrosoftProjectDataSource.Resources
        Public ReadOnly Property StartDate As Date = #2026-03-02# Implements IMicrosoftProjectDataSource.StartDate
        Public ReadOnly Property Name As String = "Build a shed" Implements IMicrosoftProjectDataSource.Name
    End Class

    Private Class Worker
        Implements IMsProjectResourceDataSource
        Public Property Name As String Implements IMsProjectResourceDataSource.Name
        ''' <summary>
        ''' The identifier reuses Name, so two resources with the same name would share an
        ''' identifier.
        ''' </summary>
        Public ReadOnly Property Identifier As Object Implements IMsProjectResourceDataSource.Identifier
            Get
                Return Name
            End Get
        End Property
    End Class

    Private Class Job
        Implements IMsProjectTaskDataSource
        Public Property Name As String Implements IMsProjectTaskDataSource.Name
        Public Property Start As Date Implements IMsProjectTaskDataSource.Start
        Public Property Finish As Date Implements IMsProjectTaskDataSource.Finish
        ''' <summary>
        ''' Both collections default to empty arrays, so a task without links or assignments never
        ''' exposes Nothing.
        ''' </summary>
        Public Property Predecessors As IEnumerable(Of IMsProjectTaskDataSource) = {} Implements IMsProjectTaskDataSource.Predecessors
        Public Property PercentComplete As Integer Implements IMsProjectTaskDataSource.PercentComplete
        Public Property AssignedResources As IEnumerable(Of IMsProjectResourceDataSource) = {} Implements IMsProjectTaskDataSource.AssignedResources
        Public ReadOnly Property IsActive As Boolean = True Implements IMsProjectTaskDataSource.IsActive
        Public Property Sequence As Integer Implements ISequencedItem.Sequence
        ''' <summary>
        ''' Returns False, so inserting a task is not expected to trigger resequencing; Sequence is
        ''' set explicitly on each Job below.
        ''' </summary>
        Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
            Return False
        End Function
    End Class

    Private Class Holidays
        Implements IMsProjectCalendarDatasource
        Public Property Exceptions As IEnumerable(Of IMsProjectExceptionDataSource) Implements IMsProjectCalendarDatasource.Exceptions
        Public ReadOnly Property Name As String = "Site calendar" Implements IMsProjectCalendarDatasource.Name
    End Class

    ''' <summary>
    ''' A single-day exception with a repeat count of 1. The remaining enum-valued properties are
    ''' fixed values the interface requires.
    ''' </summary>
    Private Class Holiday
        Implements IMsProjectExceptionDataSource
        Public ReadOnly Property RepeatsByCount As Boolean = True Implements IMsProjectExceptionDataSource.RepeatsByCount
        Public ReadOnly Property StartDate As Date = #2026-04-03# Implements IMsProjectExceptionDataSource.StartDate
        Public ReadOnly Property EndDate As Date = #2026-04-03# Implements IMsProjectExceptionDataSource.EndDate
        Public ReadOnly Property RepeatCount As Integer = 1 Implements IMsProjectExceptionDataSource.RepeatCount
        Public ReadOnly Property Name As String = "Good Friday" Implements IMsProjectExceptionDataSource.Name
        Public ReadOnly Property PeriodSkip As Integer = 1 Implements IMsProjectExceptionDataSource.PeriodSkip
        Public ReadOnly Property DaysOfWeek As MsProjectException.DaysOfWeekEnum = MsProjectException.DaysOfWeekEnum.None Implements IMsProjectExceptionDataSource.DaysOfWeek
        Public ReadOnly Property MonthItem As MsProjectException.MonthItemEnum = MsProjectException.MonthItemEnum.Day Implements IMsProjectExceptionDataSource.MonthItem
        Public ReadOnly Property MonthPosition As MsProjectException.MonthPositionEnum = MsProjectException.MonthPositionEnum.FirstPosition Implements IMsProjectExceptionDataSource.MonthPosition
        Public ReadOnly Property Month As MsProjectException.MonthEnum = MsProjectException.MonthEnum.Janurary Implements IMsProjectExceptionDataSource.Month
        Public ReadOnly Property MonthDay As Integer = 3 Implements IMsProjectExceptionDataSource.MonthDay
        Public ReadOnly Property RepeatType As MsProjectException.RepeatType = MsProjectException.RepeatType.Daily Implements IMsProjectExceptionDataSource.RepeatType
    End Class

    <Fact>
    Public Sub X8_ProjectExportsItsTasksResourcesCalendarsAndExceptions()
        Dim carpenter As New Worker With {.Name = "Carpenter"}
        Dim frame As New Job With {.Name = "Frame", .Start = #2026-03-02 08:00#, .Finish = #2026-03-04 17:00#, .Sequence = 1, .AssignedResources = {carpenter}}
        Dim roof As New Job With {.Name = "Roof", .Start = #2026-03-05 08:00#, .Finish = #2026-03-06 17:00#, .Sequence = 2, .Predecessors = {frame}, .PercentComplete = 50}
        Dim source As New Project With {.Tasks = {frame, roof}, .Resources = {carpenter}, .Calendars = {New Holidays With {.Exceptions = {New Holiday}}}}
        ' The exported text is parsed back and searched by local name, so any XML namespace on the
        ' elements does not affect the asserts.
        Dim xml = XDocument.Parse(New MsProjectExporter().ExportProjectToXml(New MsProject(source)))
        Dim names = xml.Descendants().Where(Function(e) e.Name.LocalName = "Name").Select(Function(e) e.Value).ToList
        Assert.Contains("Build a shed.xml", names)
        Assert.Contains("Frame", names)
        Assert.Contains("Roof", names)
        Assert.Contains("Carpenter", names)
        Assert.Contains("Site calendar", names)
        Assert.Contains("Good Friday", names)
        ' A PredecessorLink must come from roof's Predecessors, and an Assignment from frame's
        ' AssignedResources.
        Assert.NotEmpty(xml.Descendants().Where(Function(e) e.Name.LocalName = "PredecessorLink"))
        Assert.NotEmpty(xml.Descendants().Where(Function(e) e.Name.LocalName = "Assignment"))
        ' Wrapping Nothing must throw ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() New MsProject(Nothing))
    End Sub

End Class
