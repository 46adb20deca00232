Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml
Imports FenvoRix.Foundation.DataGridViewRowsExporter

Public Class OfficeTests

    Public Class Row
        Public Property Name As String
        Public Property Amount As Integer
        Public Property Due As Date
    End Class

    ''' <summary>
    ''' Two rows with distinct names, amounts and due values; the export test reads them back by
    ''' sheet row and column.
    ''' </summary>
    Private Shared ReadOnly Rows As Row() = {
        New Row With {.Name = "First", .Amount = 12, .Due = #2026-01-02#},
        New Row With {.Name = "Second", .Amount = 34, .Due = #2026-03-04#}}

    ''' <summary>
    ''' Four columns with indices 0 to 3. The second applies format N2 to Amount, and the fourth
    ''' reads Amount again through a descriptor built from a database type instead of a CLR type.
    ''' </summary>
    Private Shared Function GetColumns() As List(Of ExcelColumn)
        Return New List(Of ExcelColumn) From {
            New DataPropertyNameExcelColumn(New BusinessEntityPropertyDescriptor("Name", GetType(String)), 0),
            New DataPropertyNameExcelColumn(New BusinessEntityPropertyDescriptor("Amount", GetType(Integer)), 1, "N2"),
            New DataPropertyNameExcelColumn(New BusinessEntityPropertyDescriptor("Due", GetType(Date)), 2),
            New DataPropertyNameExcelColumn(New BusinessEntityPropertyDescriptor("Amount", SqlDbType.Int), 3)}
    End Function

    ''' <summary>
    ''' Produces one cell per row per column, row by row. The indexed SelectMany overload supplies
    ''' the row index and each column supplies its own index, with both formatting flags False and
    ''' empty colors.
    ''' </summary>
    Private Shared Function GetContent(columns As List(Of ExcelColumn)) As List(Of ExcelCell(Of Row))
        Return Rows.SelectMany(Function(r, i) columns.Select(Function(c) New ExcelCell(Of Row)(r, c.DefaultCellStyle, New ExcelRowFormatting(False, False, Color.Empty, Color.Empty), i, c.Index))).ToList
    End Function

    <Fact>
    Public Sub X5_ExportRowsToExcelWritesHeaderAndRows()
        Dim columns = GetColumns()
        ' The export returns the path of the written workbook. Its single sheet holds a header at
        ' row 1 and data from row 2.
        Dim path = ExportRowsToExcel(columns, GetContent(columns), showAfterGeneration:=False)
        Try
            Using package As New ExcelPackage(New FileInfo(path))
                Dim sheet = package.Workbook.Worksheets.Single()
                Assert.Equal("Exported Grid", sheet.Name)
                Assert.Equal({"Name", "Amount", "Due"}, {1, 2, 3}.Select(Function(c) sheet.Cells(1, c).Text))
                Assert.Equal("First", sheet.Cells(2, 1).Value)
                Assert.Equal(12.0, Convert.ToDouble(sheet.Cells(2, 2).Value))
                ' Dates are stored as OLE Automation serial numbers, so the value is converted
                ' back with FromOADate.
                Assert.Equal(#2026-03-04#, DateTime.FromOADate(Convert.ToDouble(sheet.Cells(3, 3).Value)))
                Assert.Equal("Second", sheet.Cells(3, 1).Value)
                Assert.Equal("34", sheet.Cells(3, 4).Text)
                ' The N2 column format appears in the sheet as the number format #,##0.00. The
                ' fourth column has no format and shows 34 as plain text.
                Assert.Equal("#,##0.00", sheet.Cells(3, 2).Style.Numberformat.Format)
            End Using
        Finally
            ' Deleting in Finally removes the file even when an assertion fails.
            File.Delete(path)
        End Try
        ' With no cells, the export returns Nothing instead of a path.
        Assert.Null(ExportRowsToExcel(columns, New List(Of ExcelCell(Of Row)), showAfterGeneration:=False))
    End Sub

    <Fact>
    Public Sub X5_CreateRecordSetFromDataTableSortsRows()
        Dim table As New DataTable
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Amount", GetType(Integer))
        table.Rows.Add("b", 2)
        table.Rows.Add("a", 1)
        Dim columns As New List(Of ExcelColumn) From {
            New DataFunctionExcelColumn(Of DataRow)("Name", GetType(String), Nothing, 0, Function(r) r(0), 10, False),
            New DataFunctionExcelColumn(Of DataRow)("Amount", GetType(Integer), Nothing, 1, Function(r) r(1), 10, False)}
        ' Each column reads its value from the DataRow by ordinal. Sorting Name descending puts b
        ' before a, and the record set is positioned on that first record.
        Dim rs = CreateRecordSetFromDataTable(Of DataRow)(table, columns, Nothing, "Name", ExportSortOrder.Descending)
        Assert.Equal(2, rs.RecordCount)
        Assert.Equal(ADODB.DataTypeEnum.adInteger, rs.Fields("Amount").Type)
        Assert.Equal("b", rs.Fields(0).Value)
        Assert.Equal(2, rs.Fields("Amount").Value)
    End Sub

    <Fact>
    Public Sub X6_RecordSetColumnsAndExportToExcel()
        Dim rs As New ADODB.Recordset
        ' These assertions pin the type mapping: Decimal gives currency, while a nullable Integer
        ' gives a wide-character variable string.
        Assert.Equal(ADODB.DataTypeEnum.adCurrency, rs.GetColumnDataType(GetType(Decimal)))
        Assert.Equal(ADODB.DataTypeEnum.adVarWChar, rs.GetColumnDataType(GetType(Integer?)))
        rs.AppendColumn("Count", rs.GetColumnDataType(GetType(Integer)))
        rs.AppendStringColumn("Label", 20)
        ' A string column is created nullable and updatable, with the requested size.
        Assert.Equal(ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldUpdatable, rs.Fields("Label").Attributes)
        Assert.Equal(20, rs.Fields("Label").DefinedSize)
        ' Columns are appended before Open; AddNew then takes parallel arrays of field names and
        ' values.
        rs.Open()
        rs.AddNew({"Count", "Label"}, {1, "one"})
        rs.MoveFirst()
        rs.ExportToExcel()
    End Sub

    <Fact>
    Public Sub X7_OfficeDetectionAnswersNotInstalled()
        Assert.False(MsOffice.IsExcelInstalled())
        Assert.False(MsOffice.IsWordInstalled())
        Assert.False(MsOffice.IsOutlookInstalled())
        Assert.Equal(New Version(0, 0, 0, 0), MsOffice.GetExcelVersion())
        Assert.Equal(900, MsOffice.ExcelCellCharacterLimit())
        ' Column references count in base 26 with no zero digit: 26 is Z, 27 rolls over to AA, 52
        ' is AZ and 53 is BA.
        Assert.Equal({"A", "Z", "AA", "AZ", "BA"}, {1, 26, 27, 52, 53}.Select(AddressOf MsOffice.GetExcelColumnReference))
    End Sub

    <Fact>
    Public Sub X9_WrapRunsThePreDisposeActionOnTheFirstDisposeOnly()
        Dim calls As New List(Of String)
        ' Wrap holds the object together with an action that receives it before disposal.
        Dim wrapper = ComWrapper.Wrap("object", Sub(o) calls.Add(o))
        Assert.Equal("object", wrapper.WrappedObject)
        wrapper.Dispose()
        Assert.True(wrapper.IsDisposed)
        ' A second Dispose does not run the action again, so the call list holds one entry.
        wrapper.Dispose()
        Assert.Equal({"object"}, calls)
    End Sub

End Class
