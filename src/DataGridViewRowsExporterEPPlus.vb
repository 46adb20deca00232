' Writes bound grid rows into a single-sheet .xlsx workbook with EPPlus, saves it under a
' temporary folder and can open it afterwards. Column objects turn each cell's bound item into a
' value, either from a named property or from a function. Formatting structures turn .NET format
' strings into Excel number formats for whole column ranges. The export runs in a fixed order:
' column widths, header styling and frozen panes, then number formats over the data ranges, then
' header text, then each content cell with its value, borders and optional row styling. A column's
' Index links cells to that column and sets the left-to-right order, while its sheet position is
' its rank in that order.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

<CLSCompliant(False)>
Public Module DataGridViewRowsExporterEPPlus


    ''' <summary>
    ''' Builds the path of a "Grid Export" subfolder of the application temporary directory and
    ''' returns what CsDirectory.EnsureDirectoryExists gives for it; every exported workbook is
    ''' saved there.
    ''' </summary>
    Public Function GetGridExportTemporaryDirectory() As DirectoryInfo
        Return CsDirectory.EnsureDirectoryExists(Path.Combine(CsDirectory.GetApplicationTemporaryDirectory().FullName, "Grid Export"))
    End Function


    ''' <summary>
    ''' Exports the given rows to a spreadsheet.
    ''' </summary>
    ''' <typeparam name="TType">The type of the databound items which are exported.</typeparam>
    Public Function ExportRowsToExcelEPPlus(Of TType)(
      columns As IEnumerable(Of ExcelColumnEPPlus),
      content As IEnumerable(Of ExcelCellEPPlus(Of TType)),
      Optional startingColumnIndex As Integer = 1,
      Optional startingRowIndex As Integer = 1,
      Optional dpiScale As Single = 72,
      Optional showAfterGeneration As Boolean = True,
      Optional includeStyleInExport As Boolean = True) As String
        ' EPPlus addresses rows and columns from 1, so a start below 1 is rejected before any work
        ' is done.
        If startingColumnIndex < 1 Then
            Throw New ArgumentOutOfRangeException("Starting Column Index must be greater than 0.")
        End If
        If startingRowIndex < 1 Then
            Throw New ArgumentOutOfRangeException("Starting Row Index must be greater than 0.")
        End If

        'If there is no content, don't create a file to add anything to it.
        If Not content.Any() Then
            ' Empty content returns Nothing and writes no file, so callers must handle a Nothing
            ' path as well as a file name.
            Return Nothing
        End If
        ' Columns are sorted by Index once here, and this order sets each column's sheet position
        ' for widths, header text and cell values.
        Dim colList = columns.OrderBy(Function(c) c.Index).ToList
        ' The row count is the number of distinct RowIndex values, not the number of cells; for
        ' example, 3 rows of 4 cells give 3.
        Dim numberOfRows = content.GroupBy(Function(c) c.RowIndex).Count()

        ' The package is disposed when the Using block ends, after the file has already been
        ' saved.
        Using package As New ExcelPackage()
            Dim sheet1 As ExcelWorksheet = package.Workbook.Worksheets.Add("Sheet 1")
            ' Header styling and freezing run before any values are written, and the header band
            ' spans exactly colList.Count columns from startingColumnIndex.
            ExportColumnHeaderInformationEPPlus(sheet1, colList, numberOfRows, dpiScale, startingColumnIndex, startingRowIndex)

            ' Number formats are set on whole column ranges first, so each cell written below
            ' picks up its column's format.
            ExportCellFormattingInformationEPPlus(sheet1, colList, content, startingColumnIndex, startingRowIndex)

            'create a dictionary for faster referencing and accounted for 
            Dim columnIndexesByColumnIndex = colList.Select(Function(c, i) Tuple.Create(c, i)).ToDictionary(Function(c) c.Item1.Index)

            'Write the Header to the spreadsheet
            For Each col In colList
                ' A column's sheet position comes from its rank in the sorted list, not from its
                ' Index, so gaps are closed up: Indexes 2, 5 and 9 with startingColumnIndex 1 land
                ' in columns 1, 2 and 3. Two columns sharing an Index make the dictionary build
                ' above throw.
                sheet1.Cells(startingRowIndex, startingColumnIndex + columnIndexesByColumnIndex(col.Index).Item2).Value = col.ExcelColumnHeader
            Next

            'Write the content to the spreadsheet.
            For Each cont In content
                ' Every cell's ColumnIndex must match some column's Index; otherwise the
                ' dictionary lookup throws KeyNotFoundException and no file is saved.
                Dim col = columnIndexesByColumnIndex(cont.ColumnIndex)
                Dim value = col.Item1.GetDataboundProperty(cont)
                ' RowIndex counts from 0 under the header, hence the + 1; with startingRowIndex 1,
                ' RowIndex 0 lands on sheet row 2.
                Dim c = sheet1.Cells(startingRowIndex + cont.RowIndex + 1, startingColumnIndex + col.Item2)
                ' Truncation only happens when the cell style expects a String; the value is then
                ' cast directly, so it has to be a String, and text longer than
                ' MsOffice.ExcelCellCharacterLimit is shortened with LeftWithElispis.
                If cont.ExcelColumnFormattingStyle.ExpectedType = GetType(String) AndAlso value IsNot Nothing AndAlso DirectCast(value, String).Length > MsOffice.ExcelCellCharacterLimit Then
                    c.Value = DirectCast(value, String).LeftWithElispis(MsOffice.ExcelCellCharacterLimit)
                Else
                    c.Value = value
                End If

                'Write out border lines
                c.Style.Border.Top.Style = ExcelBorderStyle.Thin
                ' Every data cell gets a thin border on all four sides, whether or not styling is
                ' included.
                c.Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                c.Style.Border.Left.Style = ExcelBorderStyle.Thin
                c.Style.Border.Right.Style = ExcelBorderStyle.Thin

                ' Row styling (colors, bold, strikeout) comes from each cell's own
                ' ExcelRowFormatting, so cells of one row can differ if they were built
                ' differently.
                If includeStyleInExport Then
                    'Write style to the cell
                    c.Style.Font.Color.SetColor(cont.ExcelRowFormatting.ForeColor)
                    ' The fill pattern is set to Solid before the background color, because EPPlus
                    ' applies a fill color only to a solid or patterned fill.
                    c.Style.Fill.PatternType = ExcelFillStyle.Solid
                    c.Style.Fill.BackgroundColor.SetColor(cont.ExcelRowFormatting.BackColor)
                    c.Style.Font.Bold = cont.ExcelRowFormatting.IsCellBold
                    c.Style.Font.Strike = cont.ExcelRowFormatting.IsCellStruckOut
                End If
            Next

            'Save Workbook
            Dim fileName = GetGridExportTemporaryDirectory.FullName & "\" & Guid.NewGuid.ToString & ".xlsx"
            ' A new GUID names each file, so repeated exports never overwrite one another.
            Dim outputFile = New FileInfo(fileName)
            package.SaveAs(outputFile)
            ' The saved file is marked read-only once it is written.
            outputFile.IsReadOnly = True
            ' The file path is passed to Process.Start only when showAfterGeneration is True.
            If showAfterGeneration Then
                'View Workbook
                Process.Start(fileName)
            End If
            ' The returned value is the full path of the saved workbook.
            Return fileName
        End Using
    End Function

    ''' <summary>
    ''' Initializes a number format.
    ''' </summary>
    Private Sub ExportCellFormattingInformationEPPlus(Of TType)(worksheet As ExcelWorksheet, columns As IEnumerable(Of ExcelColumnEPPlus), content As IEnumerable(Of ExcelCellEPPlus(Of TType)), startingColumnIndex As Integer, startingRowIndex As Integer)

        'First, initialize the column and figure out how many rows we will require formatting for.
        Dim numberOfRows = content.GroupBy(Function(c) c.RowIndex).Count()
        ' This uses the same sort by Index and the same position numbering as the export loop, so
        ' each format range lines up with the cells written later.
        For Each item In columns.OrderBy(Function(c) c.Index).Select(Function(c, i) Tuple.Create(c, i))
            ' The range covers rows startingRowIndex + 1 through startingRowIndex + numberOfRows
            ' in one column, so it matches the data only when RowIndex values run from 0 to count
            ' − 1; for example, 3 rows with startingRowIndex 1 give rows 2 to 4.
            Dim excelCell = worksheet.Cells(startingRowIndex + 1, startingColumnIndex + item.Item2, startingRowIndex + numberOfRows, startingColumnIndex + item.Item2)
            ' Each column's DefaultCellStyle supplies alignment and the converted number format
            ' for its whole range.
            item.Item1.DefaultCellStyle.ExportColumnFormattingToRange(excelCell)
        Next

    End Sub

    ''' <summary>
    ''' Converts a Microsoft Visual Basic formatting to a valid excel formatting string.
    ''' </summary>
    ''' <param name="cellValueType">The type of object the formatting is being applied to.</param>
    ''' <param name="visualBasicFormat">The VisualBasic formatting options.</param>
    ''' <returns></returns>
    ''' <remarks>Thanks to Microsoft - Idea and code based on http://support.microsoft.com/kb/L306022 .</remarks>
    Private Function ConvertFormatToExcelFormat(cellValueType As Type, visualBasicFormat As String) As String

        ' Patterns come from the current culture, so the same format letter can give different
        ' Excel formats on machines with different regional settings.
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        ' The type is compared by identity, so a type not listed here skips both special cases and
        ' goes to the generic quoting path below.
        Select Case cellValueType
            'If the cell contains a datetime.
            Case GetType(System.DateTime), GetType(DateTime), GetType(DateTime?), GetType(System.DateTime?)
                Dim dtfi As System.Globalization.DateTimeFormatInfo = culture.DateTimeFormat
                ' Single letters map to the culture's date patterns. The long time pattern has its
                ' "tt" designator replaced with Excel's AM/PM token. Any other format, including
                ' Nothing, gets the short date plus long time pattern.
                Select Case visualBasicFormat
                    Case "d" '- ShortDatePattern
                        Return dtfi.ShortDatePattern
                    Case "D" '- LongDatePattern
                        Return dtfi.LongDatePattern
                    Case "f" '- LongDatePattern + " " + ShortTimePattern
                        Return dtfi.LongDatePattern & " " & dtfi.ShortTimePattern
                    Case "F" '- LongDatePattern + " " + LongTimePattern
                        Return dtfi.LongDatePattern & " " & dtfi.LongTimePattern.Replace("tt", "AM/PM")
                    Case "g" '- ShortDatePattern + " " + ShortTimePattern
                        Return dtfi.ShortDatePattern & " " & dtfi.ShortTimePattern
                    Case "G" '- ShortDatePattern + " " + LongTimePattern
                        Return dtfi.ShortDatePattern & " " & dtfi.LongTimePattern.Replace("tt", "AM/PM")
                    Case Else
                        Return dtfi.ShortDatePattern & " " & dtfi.LongTimePattern.Replace("tt", "AM/PM")
                End Select

            'If the cell contains only numbers.
            Case GetType(Double), GetType(Decimal), GetType(Double?), GetType(Decimal?), GetType(Integer), GetType(Integer?), GetType(Long), GetType(Long?)
                ' For number types, an empty format skips all conversion and falls through to
                ' return Nothing below.
                If Not String.IsNullOrEmpty(visualBasicFormat) Then
                    Dim numberFormat As System.Globalization.NumberFormatInfo = culture.NumberFormat
                    'Format sould be the format type + optional number of decimal places. "C" or "C4"
                    Dim numberOfDecimals As Integer?
                    ' Anything after the first character is taken as the decimal count, as in
                    ' "C4"; a bare letter leaves the count without a value.
                    If visualBasicFormat.Length > 1 Then
                        numberOfDecimals.TryParse(visualBasicFormat.Substring(1))
                    End If
                    Select Case visualBasicFormat.Chars(0)
                        Case "C"c
                            ' With "$", ",", group size 3, "." and 2 currency digits, "C" traces
                            ' to "$" & "#" & "," & "##0" & "." & "00", giving "$#,##0.00". Without
                            ' an explicit count, the culture's CurrencyDecimalDigits is used.
                            Return numberFormat.CurrencySymbol & "#" & numberFormat.CurrencyGroupSeparator & "0".PadLeft(numberFormat.CurrencyGroupSizes.FirstOrDefault, "#"c) & numberFormat.CurrencyDecimalSeparator & String.Empty.PadLeft(If(numberOfDecimals.HasValue, numberOfDecimals.Value, numberFormat.CurrencyDecimalDigits), "0"c)
                        Case "D"c
                            ' Gives a run of zeros as long as the parsed count, so a bare "D"
                            ' gives an empty string.
                            Return String.Empty.PadLeft(numberOfDecimals.GetValueOrDefault, "0"c)
                        Case "F"c
                            ' With ".", "F2" gives "0.00" and "F" alone gives "0".
                            Return "0" & If(numberOfDecimals.GetValueOrDefault > 0, numberFormat.NumberDecimalSeparator & String.Empty.PadLeft(numberOfDecimals.Value, "0"c), String.Empty)
                        Case "N"c
                            ' With "," and group size 3, "N2" gives "#,##0.00" and "N" alone gives
                            ' "#,##0".
                            Return "#" & numberFormat.NumberGroupSeparator & "0".PadLeft(numberFormat.NumberGroupSizes.FirstOrDefault, "#"c) & If(numberOfDecimals.HasValue AndAlso numberOfDecimals.Value > 0, numberFormat.NumberDecimalSeparator & String.Empty.PadLeft(numberOfDecimals.GetValueOrDefault, "0"c), String.Empty)
                        Case "P"c
                            ' The number 0 is concatenated with the culture's percent symbol,
                            ' giving, for example, "0%".
                            Return 0 & numberFormat.PercentSymbol
                    End Select
                End If
        End Select

        ' A format letter that matches no case above falls through to here with any other value
        ' type, and an empty or Nothing format yields Nothing.
        If String.IsNullOrEmpty(visualBasicFormat) Then
            Return Nothing
        End If
        'All other values have ' removed from their formatting and their literal parts quoted, since we have a "text" value
        Return String.Join(";", visualBasicFormat.Replace("'", String.Empty).Split(";"c).Select(Function(ss)
                                                                                                    ' Only 0, #, "." and "," stay as they are; every piece
                                                                                                    ' between them, including empty ones, becomes a
                                                                                                    ' quoted literal, and each ";" section is handled
                                                                                                    ' separately. For example, "#-0" becomes ""#"-"0"",
                                                                                                    ' and "0.0" becomes ""0"".""0"".
                                                                                                    Return Chr(34) & System.Text.RegularExpressions.Regex.Replace(ss, "[0#.,]", Function(m) Chr(34) & m.Value & Chr(34)) & Chr(34)
                                                                                                End Function))
    End Function

    ''' <summary>
    ''' Sets up the column header 
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <param name="dataGridViewColumns"></param>
    ''' <param name="dpiXScale"></param>
    ''' <remarks></remarks>
    Private Sub ExportColumnHeaderInformationEPPlus(worksheet As ExcelWorksheet, dataGridViewColumns As IList(Of ExcelColumnEPPlus), numberOfRows As Integer, dpiXScale As Single, startingColumnIndex As Integer, startingRowIndex As Integer, Optional numberofRowsToFreeze As Integer = 1)
        ' Each column is paired with its position in the list, and that position, not Index, picks
        ' the sheet column whose width is set.
        For Each col In dataGridViewColumns.Select(Function(c, i) New With {.Column = c, .index = i})
            'figure out the width of the column based on DPI adjustments.
            Dim adjustedWidth = (col.Column.Width * 72) / dpiXScale
            ' The width is scaled to 72 DPI and then multiplied by 0.2; for example, width 100 at
            ' dpiXScale 96 gives 75, then 15. At the default 72 it gives 20.
            worksheet.Column(startingColumnIndex + col.index).Width = adjustedWidth * 0.2
        Next

        'Format the header row
        Dim headerArea = worksheet.Cells(startingRowIndex, startingColumnIndex, startingRowIndex, startingColumnIndex + dataGridViewColumns.Count - 1)
        ' The header band gets a solid dark fill with white bold text, wrapped and vertically
        ' centered, so long header titles stay readable.
        headerArea.Style.Fill.PatternType = ExcelFillStyle.Solid
        headerArea.Style.Fill.BackgroundColor.SetColor(Color.FromArgb(255, 22, 54, 92))
        headerArea.Style.Font.Color.SetColor(Color.White)
        headerArea.Style.Font.Bold = True
        headerArea.Style.WrapText = True
        headerArea.Style.VerticalAlignment = ExcelVerticalAlignment.Center

        'Write out border lines
        headerArea.Style.Border.Top.Style = ExcelBorderStyle.Thin
        headerArea.Style.Border.Bottom.Style = ExcelBorderStyle.Thin
        headerArea.Style.Border.Left.Style = ExcelBorderStyle.Thin
        headerArea.Style.Border.Right.Style = ExcelBorderStyle.Thin

        ' Only the last column flagged IsFrozen counts, and its Index, not its list position, sets
        ' how many columns stay fixed.
        Dim lastFrozenColumn = dataGridViewColumns.Where(Function(c) c.IsFrozen).LastOrDefault
        If lastFrozenColumn IsNot Nothing Then
            ' FreezePanes keeps rows above and columns left of the given cell fixed. With
            ' startingRowIndex 1, startingColumnIndex 1 and a last frozen Index of 1, the call is
            ' FreezePanes(2, 3), which keeps the header row and sheet columns 1 and 2 in place.
            worksheet.View.FreezePanes(startingRowIndex + numberofRowsToFreeze, startingColumnIndex + lastFrozenColumn.Index + 1)
        Else
            ' With no frozen column, only the header rows are fixed, plus any sheet columns before
            ' startingColumnIndex.
            worksheet.View.FreezePanes(startingRowIndex + numberofRowsToFreeze, startingColumnIndex)
        End If
    End Sub

#Region "Excel Column Classes"
    ''' <summary>
    ''' A class which represents the relevant excel column information.
    ''' </summary>
    Public MustInherit Class ExcelColumnEPPlus
        ''' <summary>
        ''' Index is both the sort key for the column order and the key that cells use in
        ''' ColumnIndex. Width is in grid units and is rescaled by the DPI when exported.
        ''' </summary>
        Protected Sub New(headerText As String, expectedType As Type, headerCellStyle As ExcelColumnFormattingEPPlus, defaultCellStyle As ExcelColumnFormattingEPPlus, index As Integer, width As Integer, isFrozen As Boolean)
            Me.ExcelColumnHeader = headerText
            Me.DefaultCellStyle = defaultCellStyle
            Me.Index = index
            Me.Width = width
            Me.IsFrozen = isFrozen
        End Sub
        Public Property ExcelColumnHeader As String
        Public Property DefaultCellStyle As ExcelColumnFormattingEPPlus
        Public Property Index As Integer
        Public Property Width As Integer
        Public Property IsFrozen As Boolean
        ''' <summary>
        ''' Each subclass turns a cell's bound item into the value written to the sheet.
        ''' </summary>
        Public MustOverride Function GetDataboundProperty(Of TType)(component As ExcelCellEPPlus(Of TType)) As Object
    End Class
    ''' <summary>
    ''' A class which represents the relevant excel column information for a column whose value is set to a property name.
    ''' </summary>
    Public Class DataPropertyNameExcelColumnEPPlus
        Inherits ExcelColumnEPPlus
        Sub New(ByVal linkedPropertyDescriptor As BusinessEntityPropertyDescriptor, displayIndex As Integer, Optional format As String = Nothing)
            ' The header text is the descriptor's FriendlyName, and the default style uses the
            ' descriptor's Type so number and date formats apply. Width is fixed at 100 and the
            ' column is never frozen.
            Me.New(linkedPropertyDescriptor.FriendlyName, GetType(String), New ExcelColumnFormattingEPPlus(format, GetType(String)), New ExcelColumnFormattingEPPlus(format, linkedPropertyDescriptor.Type), displayIndex, linkedPropertyDescriptor.Name, 100, False)
        End Sub
        Sub New(headerText As String, expectedType As Type, headerCellStyle As ExcelColumnFormattingEPPlus, defaultCellStyle As ExcelColumnFormattingEPPlus, index As Integer, databoundPropertyName As String, width As Integer, isFrozen As Boolean)
            MyBase.New(headerText, expectedType, headerCellStyle, defaultCellStyle, index, width, isFrozen)
            Me.DataboundPropertyName = databoundPropertyName
        End Sub
        Public Property DataboundPropertyName As String
        Public Overrides Function GetDataboundProperty(Of TType)(component As ExcelCellEPPlus(Of TType)) As Object
            ' When the item's type has no property with this name, the lookup yields Nothing and
            ' the cell gets a Nothing value instead of an error.
            Dim propertyInfo = GetPropertyDescriptor(component.DataboundItem)
            If propertyInfo IsNot Nothing Then
                Return propertyInfo.GetValue(component.DataboundItem)
            Else
                Return Nothing
            End If
        End Function
        Private Function GetPropertyDescriptor(objectToExtractFrom As Object) As PropertyDescriptor
            ' A Static local in an instance method is kept per column instance, so each column
            ' caches its own lookups keyed by the item's runtime type.
            Static cachedPropertyDescriptorbyType As New Dictionary(Of Type, PropertyDescriptor)
            Dim retVal As PropertyDescriptor = Nothing
            If Not cachedPropertyDescriptorbyType.TryGetValue(objectToExtractFrom.GetType, retVal) Then
                ' The name match uses String.Equals, which is case-sensitive and ordinal.
                retVal = TypeDescriptor.GetProperties(objectToExtractFrom).OfType(Of PropertyDescriptor).FirstOrDefault(Function(pd) String.Equals(pd.Name, DataboundPropertyName))
                ' A Nothing result is cached too, so a type lacking the property is not searched
                ' again.
                cachedPropertyDescriptorbyType.Add(objectToExtractFrom.GetType, retVal)
            End If
            Return retVal
        End Function
    End Class
    ''' <summary>
    ''' A class which represents the relevant excel column information for a column whose value is set to the result of a function.
    ''' </summary>
    ''' <typeparam name="TFunctionInput">The type of object which is passed into the function.</typeparam>
    Public Class DataFunctionExcelColumnEPPlus(Of TFunctionInput)
        Inherits ExcelColumnEPPlus
        Sub New(headerText As String, expectedType As Type, format As String, index As Integer, dataFunction As Func(Of TFunctionInput, Object), width As Integer, isFrozen As Boolean)
            ' The header style always expects String, while cell values use expectedType, so the
            ' column's number format follows the function's result type.
            MyBase.New(headerText, expectedType, New ExcelColumnFormattingEPPlus(format, GetType(String)), New ExcelColumnFormattingEPPlus(format, expectedType), index, width, isFrozen)
            m_DataFunction = dataFunction
        End Sub
        Private m_DataFunction As Func(Of TFunctionInput, Object)
        Public ReadOnly Property DataFunction As Func(Of TFunctionInput, Object)
            Get
                Return m_DataFunction
            End Get
        End Property
        Public Overrides Function GetDataboundProperty(Of TType)(component As ExcelCellEPPlus(Of TType)) As Object
            ' The bound item is converted with AsType to the function's input type; a Nothing
            ' result stops the export with an InvalidCastException that names the source type, or
            ' "Nothing" when there is no item.
            Dim valueToApplyFunctionTo = component.DataboundItem.AsType(Of TFunctionInput)
            If valueToApplyFunctionTo Is Nothing Then
                Dim sourceTypeName As String = If(component.DataboundItem Is Nothing, "Nothing", component.DataboundItem.GetType.Name)
                Throw New InvalidCastException("Unable to extract object of type """ & sourceTypeName & """ to """ & GetType(TFunctionInput).Name & """")
            End If
            Return DataFunction.Invoke(valueToApplyFunctionTo)
        End Function
    End Class
#End Region

#Region "Lookup Classes"
    ''' <summary>
    ''' A combination of dataGridViewCells and IDataGridViewRowInfo for easy mapping during generic processing.
    ''' </summary>
    ''' <typeparam name="TType">The generic type used for this export.</typeparam>
    Public Class ExcelCellEPPlus(Of TType)
        ''' <summary>
        ''' RowIndex counts from 0 below the header, and ColumnIndex must equal some column's Index,
        ''' not its sheet position.
        ''' </summary>
        Sub New(dataBoundItem As TType, currentCellStyle As ExcelColumnFormattingEPPlus, excelRowFormatting As ExcelRowFormattingEPPlus, rowIndex As Integer, columnIndex As Integer)
            Me.DataboundItem = dataBoundItem
            Me.ExcelColumnFormattingStyle = currentCellStyle
            Me.ExcelRowFormatting = excelRowFormatting
            Me.RowIndex = rowIndex
            Me.ColumnIndex = columnIndex
        End Sub
        ''' <summary>
        ''' In the export, only ExpectedType is read from this style, to decide whether long text is
        ''' truncated.
        ''' </summary>
        Public Property ExcelColumnFormattingStyle As ExcelColumnFormattingEPPlus
        Public Property ExcelRowFormatting As ExcelRowFormattingEPPlus
        Public Property DataboundItem As TType
        Public Property RowIndex As Integer
        Public Property ColumnIndex As Integer
    End Class
    ''' <summary>
    ''' A class representing the formatting for a particular cell.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Structure ExcelColumnFormattingEPPlus
        ''' <summary>
        ''' Alignments left as Nothing are not applied later, so the range keeps whatever alignment
        ''' it already had.
        ''' </summary>
        Public Sub New(format As String, expectedType As Type, Optional horizontalAlignment As ExcelHorizontalAlignment? = Nothing, Optional verticalAlignment As ExcelVerticalAlignment? = Nothing)
            If horizontalAlignment IsNot Nothing Then
                Me.HorizontalAlignment = horizontalAlignment.Value
            End If
            If verticalAlignment IsNot Nothing Then
                Me.VerticalAlignment = verticalAlignment.Value
            End If
            Me.Format = format
            ' Nullable types are unwrapped, so Integer? is stored as Integer and matches the plain
            ' type cases in the format conversion.
            Me.ExpectedType = If(expectedType Is Nothing, Nothing, If(Nullable.GetUnderlyingType(expectedType), expectedType))
        End Sub
        Public Property HorizontalAlignment As ExcelHorizontalAlignment?
        Public Property VerticalAlignment As ExcelVerticalAlignment?
        Public Property Format As String
        Public Property ExpectedType As Type
        Public Sub ExportColumnFormattingToRange(range As ExcelRange)
            If Me.HorizontalAlignment IsNot Nothing Then
                range.Style.HorizontalAlignment = Me.HorizontalAlignment.Value
            End If
            If Me.VerticalAlignment IsNot Nothing Then
                range.Style.VerticalAlignment = Me.VerticalAlignment.Value
            End If
            ' The Excel number format is recomputed from the current culture each time this runs,
            ' and any format the conversion can't map is still passed through its quoting path.
            range.Style.Numberformat.Format = ConvertFormatToExcelFormat(Me.ExpectedType, Me.Format)
        End Sub
    End Structure
    ''' <summary>
    ''' A class representing the formatting for a particular row.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Structure ExcelRowFormattingEPPlus
        ''' <summary>
        ''' These colors, bold and strikeout values are written to each cell only when
        ''' includeStyleInExport is True.
        ''' </summary>
        Public Sub New(isBold As Boolean, isStruckout As Boolean, foreColor As Color, backColor As Color)
            Me.IsCellBold = isBold
            Me.IsCellStruckOut = isStruckout
            Me.ForeColor = foreColor
            Me.BackColor = backColor
        End Sub
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property IsCellBold As Boolean
        Public Property IsCellStruckOut As Boolean
    End Structure
#End Region

End Module
