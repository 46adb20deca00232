Imports ADODB
Imports System.Drawing
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Datagridview Row exporter exports a series of DatagridViewrows that are IDataErrorInfos and INotifyPropertyChanged to excel,
''' it maps cells and column elements to values in the business/data object.
'''     from:
'''     http://support.microsoft.com/kb/306022
''' </summary>
<CLSCompliant(False)>
Public Module DataGridViewRowsExporter

#Region "Public Methods"

    ''' <summary>
    ''' Export datagridview data to a excel workbook with a worksheet containing a record set of the responses
    ''' </summary>
    ''' <param name="columns">The columns.</param>
    ''' <param name="content">The content.</param>
    ''' <param name="recordSet">The record set.</param>
    ''' <param name="rowSubGridRetrivalFunction">The row subgrid retrieval function.</param>
    ''' <param name="startingColumnIndex">Index of the starting column.</param>
    ''' <param name="startingRowIndex">Index of the starting row.</param>
    ''' <param name="dpiScale">The dpi scale.</param>
    ''' <param name="showAfterGeneration">if set to <c>true</c> [show after generation].</param>
    ''' <returns></returns>
    ''' <exception cref="System.ArgumentOutOfRangeException"></exception>
    Public Function ExportRowsToExcel(Of TType)(columns As IEnumerable(Of ExcelColumn), content As IEnumerable(Of ExcelCell(Of TType)), recordSet As ADODB.Recordset, Optional rowSubGridRetrivalFunction As Func(Of TType, Tuple(Of IEnumerable(Of ExcelColumn), IEnumerable(Of ExcelCell(Of Object)))) = Nothing, Optional startingColumnIndex As Integer = 1, Optional startingRowIndex As Integer = 1, Optional dpiScale As Single = 72, Optional showAfterGeneration As Boolean = True) As String
        ' Both indexes are one-based sheet positions.
        If startingColumnIndex < 1 Then
            Throw New ArgumentOutOfRangeException("Starting Column Index must be greater than 0.")
        End If
        If startingRowIndex < 1 Then
            Throw New ArgumentOutOfRangeException("Starting Row Index must be greater than 0.")
        End If
        Dim filePath As String
        ' Empty content returns Nothing without starting Excel.
        If content.Any() Then
            ' When the workbook is not shown, disposal quits Excel and closes the workbook. When
            ' it is shown, Excel is left running for the user.
            Using excelApplicationWrapper = Wrap(Of Excel.Application)(New Excel.Application, Sub(a) If Not showAfterGeneration Then a.Quit())
                Using books = Wrap(Of Excel.Workbooks)(excelApplicationWrapper.WrappedObject.Workbooks, Sub(books1) If Not showAfterGeneration Then books1.Close())
                    Using wrapper = Wrap(Of Excel.Workbook)(books.WrappedObject.Add, Sub(w) If Not showAfterGeneration Then w.Close())
                        Using sheetsWrapper = Wrap(Of Excel.Sheets)(wrapper.WrappedObject.Sheets)
                            Using activeSheet = Wrap(Of Excel.Worksheet)(sheetsWrapper.WrappedObject.Add)
                                ' The newly added sheet is kept and every other sheet is deleted,
                                ' so the workbook holds only the export.
                                sheetsWrapper.WrappedObject.OfType(Of Excel.Worksheet).ToList.ForEach(Sub(sheet) If sheet IsNot activeSheet.WrappedObject Then sheet.Delete())
                                ExportRowsToOpenSheet(activeSheet.WrappedObject, recordSet, columns, content, startingColumnIndex, startingRowIndex, rowSubGridRetrivalFunction, dpiScale:=dpiScale, showAfterGeneration:=showAfterGeneration)
                                Using wsWrapper = Wrap(activeSheet.WrappedObject)
                                End Using
                            End Using
                            If Not showAfterGeneration Then
                                ' A new GUID name keeps separate exports from overwriting each
                                ' other in the temporary folder.
                                filePath = Path.Combine(CsDirectory.TryGetTempPath, Guid.NewGuid.ToString & ".xlsx")
                                excelApplicationWrapper.WrappedObject.DisplayAlerts = False
                                ' Marking the workbook as saved and turning off alerts lets Close
                                ' and Quit run on disposal without prompting. SaveCopyAs writes
                                ' the file without giving the workbook that path.
                                wrapper.WrappedObject.Saved = True
                                wrapper.WrappedObject.SaveCopyAs(filePath)
                                ' The disposal actions close the workbook and quit Excel after
                                ' this path is returned, innermost first.
                                Return filePath
                            Else
                                excelApplicationWrapper.WrappedObject.Visible = True
                                ' The workbook has never been saved, so this is its default name
                                ' rather than a path on disk.
                                Return wrapper.WrappedObject.FullName
                            End If
                        End Using
                    End Using
                End Using
            End Using
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Exports the rows to excel using the metadata information contained within the excel column. It first converts to a record set to more efficiently export to excel 
    ''' (less slow calls over the com layer).
    ''' Please note that excel will cull the string values at 256 characters,
    ''' please only use custom classes as they will not be culled. 
    ''' </summary>
    ''' <param name="columns">The columns to be exported.</param>
    ''' <param name="content">The content rows to be exported.</param>
    ''' <param name="dpiScale"></param>
    ''' <remarks>
    ''' </remarks>
    Public Function ExportRowsToExcel(Of TType)(columns As IEnumerable(Of ExcelColumn), content As IEnumerable(Of ExcelCell(Of TType)), Optional rowSubGridRetrivalFunction As Func(Of TType, Tuple(Of IEnumerable(Of ExcelColumn), IEnumerable(Of ExcelCell(Of Object)))) = Nothing, Optional startingColumnIndex As Integer = 1, Optional startingRowIndex As Integer = 1, Optional dpiScale As Single = 96, Optional showAfterGeneration As Boolean = True) As String
        ' Empty content returns Nothing without building a recordset or starting Excel.
        If content.Any Then
            ' The recordset fields follow the columns in Index order, which is the order the
            ' headers are written in.
            Dim rs = CreateRecordSet(columns.OrderBy(Function(c) c.Index).ToList, content)
            Dim filePath As String = ExportRowsToExcel(columns, content, rs, rowSubGridRetrivalFunction, startingColumnIndex, startingRowIndex, dpiScale, showAfterGeneration)
            Return filePath
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Exports the contents of an opened worksheet using a record set of data.
    ''' </summary>
    ''' <typeparam name="TType">The type of the cell item.</typeparam>
    ''' <param name="workSheet">The opened worksheet to be exported to.</param>
    ''' <param name="recordSet">The record set to add contents of.</param>
    ''' <param name="columns">The columns.</param>
    ''' <param name="content">The content.</param>
    ''' <param name="startingColumnIndex">Index of the starting column.</param>
    ''' <param name="startingRowIndex">Index of the starting row.</param>
    ''' <param name="rowSubGridRetrival">The row subgrid retrieval function.</param>
    ''' <param name="groupRows">Whether or not to group rows (useful for subrids).</param>
    ''' <param name="dpiScale">The Dots Per Inch scale.</param>
    ''' <param name="showAfterGeneration">Whether or not to show the file after generation.</param>
    Public Sub ExportRowsToOpenSheet(Of TType)(workSheet As Excel.Worksheet, recordSet As ADODB.Recordset, columns As IEnumerable(Of ExcelColumn), content As IEnumerable(Of ExcelCell(Of TType)), startingColumnIndex As Integer, startingRowIndex As Integer, Optional rowSubGridRetrival As Func(Of TType, Tuple(Of IEnumerable(Of ExcelColumn), IEnumerable(Of ExcelCell(Of Object)))) = Nothing, Optional groupRows As Boolean = False, Optional dpiScale As Single = 72, Optional showAfterGeneration As Boolean = True)
        ExportToExcelWithRecordSet(workSheet, recordSet, columns, content, startingColumnIndex, startingRowIndex, dpiScale, rowSubGridRetrival, groupRows)
        'Only show the first outline level by default
        workSheet.Outline.ShowLevels(1)
        workSheet.Name = "Exported Grid"
        If showAfterGeneration Then
            Using pageSetup = Wrap(Of Excel.PageSetup)(workSheet.PageSetup)
                ' &P and &N are Excel header codes for the current page number and the total page
                ' count.
                pageSetup.WrappedObject.LeftHeader = "Page &P of &N"
                pageSetup.WrappedObject.RightHeader = (DateTime.Now.ToLongDateString() + Convert.ToString(" ")) & DateTime.Now.ToLongTimeString()
            End Using
            ' With UserControl set, Excel stays open after the program releases its references,
            ' because the user now controls it.
            workSheet.Application.UserControl = True
        End If
    End Sub

    ''' <summary>
    ''' Creates the records with enriched information through the column header number format calls.
    ''' It adds all columns with clear to omit header lists.
    ''' </summary>
    ''' <param name="columns">The columns.</param>
    ''' <param name="content">The content.</param>
    ''' <returns></returns>
    <CLSCompliant(False)>
    Public Function CreateRecordSet(Of TType)(columns As IEnumerable(Of ExcelColumn), content As IEnumerable(Of ExcelCell(Of TType))) As ADODB.Recordset
        Dim rs As ADODB.Recordset = New ADODB.Recordset()

        ' Columns are taken in Index order, and duplicate headers get distinct field names because
        ' each field needs its own name.
        Dim labelsWithColumns As List(Of Tuple(Of String, ExcelColumn)) = GetExcelFieldNamesWithColumns(columns.OrderBy(Function(c) c.Index).ToList)

        For Each labelsWithColumn In labelsWithColumns
            Dim toAddColumn = labelsWithColumn.Item2

            Dim dt As DataTypeEnum = TranslateTypeToDataTableType(toAddColumn.ExpectedType)
            Dim fieldName As String = labelsWithColumn.Item1
            Dim fieldAttributes = FieldAttributeEnum.adFldUpdatable Or FieldAttributeEnum.adFldIsNullable Or FieldAttributeEnum.adFldMayBeNull
            If dt = DataTypeEnum.adVarWChar Then
                ' Text fields are sized to the Excel cell character limit. Other types take their
                ' fixed size from ADO.
                rs.Fields.Append(fieldName, dt, MsOffice.ExcelCellCharacterLimit(),
                fieldAttributes, Type.Missing)
            Else
                rs.Fields.Append(fieldName, dt, 0, fieldAttributes, Type.Missing)
            End If
        Next

        ' The recordset is opened without a source or connection, so it is held only in memory.
        rs.Open(Type.Missing, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1)

        Try
            ' Only the first cell of each RowIndex is used, giving one record per row. Every
            ' column reads its value from the cell's DataboundItem, so the cells of one row are
            ' expected to share that item.
            For Each cell As ExcelCell(Of TType) In content.GroupBy(Function(c) c.RowIndex).Select(Function(r) r.First)
                rs.AddNew()

                For Each labelWithColumn In labelsWithColumns
                    Dim column = labelWithColumn.Item2
                    Dim fieldName As String = labelWithColumn.Item1

                    Dim adoField As Field = rs.Fields.OfType(Of Field).First(Function(f) String.Equals(f.Name, fieldName))

                    If Not adoField Is Nothing Then
                        Dim cellValue As Object = column.GetDataboundProperty(cell)
                        ' Nothing and empty text become DBNull. All fields appended here are
                        ' nullable.
                        If cellValue Is Nothing OrElse String.IsNullOrEmpty(cellValue.ToString()) Then
                            If (adoField.Attributes And FieldAttributeEnum.adFldIsNullable) = FieldAttributeEnum.adFldIsNullable Then adoField.Value = DBNull.Value

                        Else
                            If TypeOf cellValue Is System.DateTime Or TypeOf cellValue Is DateTime Then
                                ' DateTime.MinValue is written as DBNull so that unset dates show
                                ' as empty cells.
                                adoField.Value = If(DateTime.Equals(DirectCast(cellValue, DateTime), DateTime.MinValue), DBNull.Value, cellValue)
                            Else
                                'The string type in Excel cannot handle numerical values within the column. Set the incoming value to string.
                                If adoField.Type = DataTypeEnum.adVarWChar _
                        Or adoField.Type = DataTypeEnum.adLongVarWChar _
                        Or adoField.Type = DataTypeEnum.adVarChar _
                        Or adoField.Type = DataTypeEnum.adLongVarChar Then
                                    ' In a text field strings are stored as they are, and any
                                    ' other value, such as an enum's name, as its text.
                                    If GetType(String).IsAssignableFrom(cellValue.GetType) Then
                                        adoField.Value = cellValue
                                    Else
                                        adoField.Value = cellValue.ToString
                                    End If
                                Else
                                    adoField.Value = cellValue
                                End If
                            End If
                            'Record set string values are limited to the excel cell character limit
                            If TypeOf adoField.Value Is String Then
                                Dim toAssign As String = DirectCast(adoField.Value, String)
                                ' Longer text is cut to the Excel cell character limit.
                                If toAssign.Length > MsOffice.ExcelCellCharacterLimit() Then
                                    adoField.Value = toAssign.LeftWithElispis(MsOffice.ExcelCellCharacterLimit())
                                End If
                            End If
                        End If
                    End If
                Next

            Next
        Catch ex As Exception
            ' Any failure while filling records is rethrown, with the original exception kept as
            ' the inner exception.
            Throw New Exception("Issue encountered while exporting.", ex)
        End Try

        ' After the last AddNew the current record is the last one. Moving back to the first lets
        ' CopyFromRecordset copy every record. An empty recordset is at BOF and is left as it is.
        If Not rs.BOF Then
            rs.MoveFirst()
        End If

        Return rs
    End Function

    ''' <summary>
    ''' Creates a recordSet from a datatable from data source sorted with the grid's sort order.
    ''' </summary>
    ''' <param name="dataTable">The data table.</param>
    ''' <param name="columns">The columns.</param>
    ''' <param name="data">The data.</param>
    ''' <param name="sortColumn">The sort column.</param>
    ''' <param name="sortOrder">The sort order.</param>
    ''' <returns></returns>
    Public Function CreateRecordSetFromDataTable(Of TType)(dataTable As DataTable, columns As IEnumerable(Of ExcelColumn), data As IEnumerable(Of ExcelCell(Of TType)), sortColumn As String, sortOrder As ExportSortOrder) As ADODB.Recordset
        Dim recordset As ADODB.Recordset = New ADODB.Recordset()

        ' A client-side, static, optimistic recordset can take AddNew and value changes without a
        ' connection.
        recordset.CursorLocation = CursorLocationEnum.adUseClient

        Dim fields As ADODB.Fields = recordset.Fields
        ' ReSharper disable once SuggestVarOrType_Elsewhere
        Dim columnListFromGrid = dataTable.Columns

        For Each column In columns.OrderBy(Function(c) c.Index)
            ' Each column's ExcelColumnHeader must name a column of the DataTable.
            Dim dataTableColumn As DataColumn = dataTable.Columns(column.ExcelColumnHeader)

            fields.Append(dataTableColumn.ColumnName, TranslateTypeToDataTableType(dataTableColumn.DataType), dataTableColumn.MaxLength, If(dataTableColumn.AllowDBNull, ADODB.FieldAttributeEnum.adFldIsNullable, ADODB.FieldAttributeEnum.adFldUnspecified), Nothing)

        Next

        recordset.Open(Type.Missing, Type.Missing, CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, Options:=0)
        Dim rows As IEnumerable(Of DataRow) = dataTable.Rows.OfType(Of DataRow)
        ' Rows are sorted in memory before they are added. An empty sortColumn keeps the
        ' DataTable's own order.
        If Not String.IsNullOrEmpty(sortColumn) Then
            Select Case sortOrder
                Case ExportSortOrder.Ascending
                    rows = rows.OrderBy(Function(dr) dr.Item(sortColumn))
                Case ExportSortOrder.Descending
                    rows = rows.OrderByDescending(Function(dr) dr.Item(sortColumn))
                Case Else : Throw New NotImplementedException("Sort Order " + sortOrder.ToString & " not supported.")
            End Select
        End If

        For Each row In rows.ToList
            recordset.AddNew(Type.Missing, Type.Missing)

            For i As Integer = 0 To dataTable.Columns.Count - 1
                ' Values are assigned by DataTable column position. The fields must therefore have
                ' been appended in the DataTable's own column order and must cover all of its
                ' columns.
                recordset.Fields(CObj(i)).Value = row.Item(i)
            Next
        Next
        If Not recordset.BOF Then recordset.MoveFirst()
        Return recordset
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Exports the rows to excel using the metadata information
    ''' contained within the excel column.
    ''' Please note that excel will cull the string values at 256 characters,
    ''' please only use custom classes as they will not be culled.
    ''' </summary>
    ''' <param name="columns">The columns to be exported.</param>
    ''' <param name="content">The content rows to be exported.</param>
    ''' <param name="dpiScale"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub ExportToExcelWithRecordSet(Of TType)(
        workSheet As Excel.Worksheet, recordSet As ADODB.Recordset,
        columns As IEnumerable(Of ExcelColumn), cellContent As IEnumerable(Of ExcelCell(Of TType)),
            startingColumnIndex As Integer, startingRowIndex As Integer, dpiScale As Single,
            Optional rowSubGridRetrival As Func(Of TType, Tuple(Of IEnumerable(Of ExcelColumn), IEnumerable(Of ExcelCell(Of Object)))) = Nothing, Optional groupRows As Boolean = False)
        ' Note that record set indexes are 0 based --> Therefore we do not need add one at the end of the declination
        Dim recordSetStartingRowIndex As Integer = startingRowIndex + 1
        ' There is one sheet row per distinct RowIndex, however many cells a row has.
        Dim rowCount As Integer = cellContent.GroupBy(Function(c) c.RowIndex).Count
        'Copy content data to Excel
        Using wrapper = Wrap(Of Excel.Range)(workSheet.Cells(recordSetStartingRowIndex, startingColumnIndex))
            ' Data starts one row below the header row at startingRowIndex. CopyFromRecordset
            ' copies from the recordset's current record to its end, which is why CreateRecordSet
            ' moves back to the first record.
            wrapper.WrappedObject.CopyFromRecordset(recordSet)
        End Using

        Dim orderedColumns = columns.OrderBy(Function(c) c.Index).ToList()

        ExportColumnHeaderInformation(workSheet, orderedColumns, startingColumnIndex, startingRowIndex, rowCount, dpiScale)
        'Apply formatting
        ExportCellFormattingInformation(workSheet, orderedColumns, cellContent, startingColumnIndex, recordSetStartingRowIndex)
        'Group rows if desired
        Using startWrapper = Wrap(Of Object)(workSheet.Cells(startingRowIndex, startingColumnIndex))
            ' The bordered block covers the header row plus rowCount data rows. With the header at
            ' row 1 and 10 rows, it ends at row 11.
            Using endWrapper = Wrap(Of Object)(workSheet.Cells(startingRowIndex + rowCount, startingColumnIndex + orderedColumns.Count - 1))
                Using rangeWrapper = Wrap(Of Excel.Range)(workSheet.Range(startWrapper.WrappedObject, endWrapper.WrappedObject))
                    'Format All Borders
                    Using bordersWrapper = Wrap(Of Excel.Borders)(rangeWrapper.WrappedObject.Borders)
                        bordersWrapper.WrappedObject.Color = System.Drawing.Color.Black
                        bordersWrapper.WrappedObject.LineStyle = Excel.XlLineStyle.xlContinuous
                    End Using
                    If groupRows Then
                        Using rowsWrapper = Wrap(Of Excel.Range)(rangeWrapper.WrappedObject.Rows)
                            rowsWrapper.WrappedObject.Group()
                        End Using
                    End If
                End Using
            End Using
        End Using

        If rowSubGridRetrival IsNot Nothing Then
            ' Rows are handled from the bottom up, so inserting subgrid rows below one row never
            ' shifts the sheet rows of rows not yet handled. Index is the sheet row of the parent
            ' data row.
            Dim orderedSubGrid = cellContent.GroupBy(Function(cc) cc.RowIndex).Select(Function(rc, i) New With {.DataBoundItem = rc.First.DataboundItem, .Index = rc.First.RowIndex + recordSetStartingRowIndex}).OrderByDescending(Function(r) r.Index).ToList
            For Each gridRow In orderedSubGrid
                Dim subgridCollections = rowSubGridRetrival.Invoke(gridRow.DataBoundItem)
                'Modify subgrid content to move less slowly through the com layer and export the subgrid content
                If subgridCollections.Item2.Any Then
                    ' This makes room for the subgrid header plus its rows, directly below the
                    ' parent row. With subgrid row indexes 0 to 2 it inserts 4 rows.
                    InsertMultipleRows(workSheet, gridRow.Index + 1, subgridCollections.Item2.Max(Function(i) i.RowIndex) + 2)
                    Dim subGridRecordSet As Recordset = CreateRecordSet(Of Object)(subgridCollections.Item1, subgridCollections.Item2)
                    ' The subgrid is written one column to the right, with its header on the first
                    ' inserted row, and it is grouped. No retrieval function is passed, so nesting
                    ' stops at one level.
                    ExportToExcelWithRecordSet(workSheet, subGridRecordSet, subgridCollections.Item1.ToList, subgridCollections.Item2.ToList, startingColumnIndex + 1, gridRow.Index + 1, dpiScale, groupRows:=True)
                End If
            Next
        End If
        LogFile.EnterTrace("DataGridViewExporter.ExportRowsToOpenSheet", "Finishing Exporting with Record Set")
    End Sub

    ''' <summary>
    ''' Exports the cell formatting information.
    ''' </summary>
    ''' <typeparam name="TType">The type of an Item in the content.</typeparam>
    ''' <param name="sheet">The sheet.</param>
    ''' <param name="content">The content.</param>
    ''' <param name="columns">The columns.</param>
    ''' <param name="startingAtColumn">The starting at column.</param>
    ''' <param name="startingAtRow">The starting at row.</param>
    Private Sub ExportCellFormattingInformation(Of TType)(sheet As Excel.Worksheet,
                                                                columns As IEnumerable(Of ExcelColumn),
                                                                content As IEnumerable(Of ExcelCell(Of TType)),
                                                                startingAtColumn As Integer, startingAtRow As Integer)
        Dim columnFormattingDictionary As Dictionary(Of Integer, ExcelColumnFormatting)
        Dim rowFormattingDictionary As Dictionary(Of Integer, ExcelRowFormatting)

        ' Row-wide majority formatting is applied first. The loops below then touch only cells
        ' that differ from their column default or their row summary, which keeps COM calls few.
        rowFormattingDictionary = ApplySimilarRowFormatting(sheet, content, startingAtColumn, startingAtRow)
        columnFormattingDictionary = columns.ToDictionary(Function(c) c.Index, Function(c) c.DefaultCellStyle)
        ' This maps a column Index to its zero-based position on the sheet, so cells are placed by
        ' column order rather than by raw Index value. ToDictionary throws if two columns share an
        ' Index.
        Dim columnToSheetIndexDictionary = columns.OrderBy(Function(c) c.Index).Select(Function(c, i) Tuple.Create(c.Index, i)).ToDictionary(Function(d) d.Item1, Function(d) d.Item2)
        Dim getCellRange = Function(c As ExcelCell(Of TType))
                               Dim rowIndex As Integer = c.RowIndex + startingAtRow
                               ' A cell whose ColumnIndex is not the Index of any column throws
                               ' KeyNotFoundException.
                               Dim columnIndex As Integer = columnToSheetIndexDictionary(c.ColumnIndex) + startingAtColumn
                               Dim rangeWrapper = Wrap(Of Excel.Range)(sheet.Cells(rowIndex, columnIndex))
                               Return New With {.ContentItem = c, .Range = rangeWrapper}
                           End Function
        Using excelApplication = Wrap(Of Excel.Application)(sheet.Application)
            'We have a seperate sub to apply the column formatting information on itself no need to override in a call to all cells as these properties may be overwitten by subsequent calls
            For Each cellStyleColorAndHasBeenOverwrittenGroup In content.Where(Function(c) Not Object.Equals(columnFormattingDictionary(c.ColumnIndex), c.ExcelColumnFormattingStyle)).Select(getCellRange).GroupBy(Function(c) c.ContentItem.ExcelColumnFormattingStyle)
                Using rangeToExport = BulkCombineRanges(excelApplication.WrappedObject, cellStyleColorAndHasBeenOverwrittenGroup.Select(Function(c) c.Range).ToList)
                    Dim headerToExport As ExcelColumnFormatting = cellStyleColorAndHasBeenOverwrittenGroup.First.ContentItem.ExcelColumnFormattingStyle
                    headerToExport.ExportColumnFormattingToRange(rangeToExport.WrappedObject)
                End Using
                ' The per-cell wrappers are released once the combined range has been used.
                cellStyleColorAndHasBeenOverwrittenGroup.Select(Function(c) c.Range).ToList.ForEach(Sub(r) r.Dispose())
            Next
            For Each cellStyleColorAndHasBeenOverwrittenGroup In content.Where(Function(c) Not Object.Equals(rowFormattingDictionary(c.RowIndex), c.ExcelRowFormatting)).Select(getCellRange).GroupBy(Function(c) c.ContentItem.ExcelRowFormatting)
                Using rangeToExport = BulkCombineRanges(excelApplication.WrappedObject, cellStyleColorAndHasBeenOverwrittenGroup.Select(Function(c) c.Range).ToList)
                    cellStyleColorAndHasBeenOverwrittenGroup.First.ContentItem.ExcelRowFormatting.ApplyFormattingToRange(rangeToExport.WrappedObject)
                End Using
                'Dont know why it is neccesary to release these earlier, possibly a com release issue
                cellStyleColorAndHasBeenOverwrittenGroup.Select(Function(c) c.Range).ToList.ForEach(Sub(r) r.Dispose())
            Next
        End Using
    End Sub

    Private Function ApplySimilarRowFormatting(Of TType)(sheet As Excel.Worksheet, cellContent As IEnumerable(Of ExcelCell(Of TType)), ByVal startColumnIndex As Integer, ByVal rowStartIndex As Integer) As Dictionary(Of Integer, ExcelRowFormatting)
        ' There is one entry per sheet row, holding its majority formatting, its RowIndex and how
        ' many cells it has.
        Dim formattedCellRowGroup = cellContent.GroupBy(Function(c) c.RowIndex).Select(Function(rc, i) New With {
                            .Formatting = New ExcelRowFormatting(rc.Select(Function(c) c.ExcelRowFormatting).ToList),
                            .RowIndex = rc.First.RowIndex,
                            .ItemCount = rc.Count
                        })

        ' Rows with equal summary formatting are combined and formatted in a single call.
        For Each formattingGroup In formattedCellRowGroup.GroupBy(Function(r) r.Formatting)
            Dim rangeWrappers As New List(Of ComWrapper.ComWrapper(Of Excel.Range))
            For Each item In formattingGroup
                ' Each row range starts at startColumnIndex and spans ItemCount cells, so a row's
                ' cells are taken to fill adjacent columns.
                Using startWrapper = Wrap(Of Object)(sheet.Cells(rowStartIndex + item.RowIndex, startColumnIndex)),
                    endWrapper = Wrap(Of Object)(sheet.Cells(rowStartIndex + item.RowIndex, startColumnIndex + item.ItemCount - 1))
                    rangeWrappers.Add(Wrap(sheet.Range(startWrapper.WrappedObject, endWrapper.WrappedObject)))
                End Using
            Next
            Using excelApplication = Wrap(Of Excel.Application)(sheet.Application)
                Using combinedRangeWrapper = BulkCombineRanges(excelApplication.WrappedObject, rangeWrappers.ToList)
                    formattingGroup.First.Formatting.ApplyFormattingToRange(combinedRangeWrapper.WrappedObject)
                End Using
            End Using
            rangeWrappers.ForEach(Sub(rr) rr.Dispose())
        Next

        ' The summary per RowIndex lets the caller skip cells that already match their row.
        Return formattedCellRowGroup.ToDictionary(Function(r) r.RowIndex, Function(r) r.Formatting)
    End Function

    ''' <summary>
    ''' Exports the column header information contained in the excel column exporters.
    ''' </summary>
    ''' <param name="sheet">The excel sheet we are exporting to.</param>
    ''' <param name="dataGridViewColumns">The data grid view columns.</param>
    ''' <param name="startingColumnIndex">The starting column index.</param>
    ''' <param name="startingRowIndex">The starting row index.</param>
    Private Sub ExportColumnHeaderInformation(sheet As Excel.Worksheet, dataGridViewColumns As IList(Of ExcelColumn), startingColumnIndex As Integer, startingRowIndex As Integer, numberOfRows As Integer, dpiXScale As Single)
        For Each column In dataGridViewColumns.Select(Function(c, i) New With {.Column = c, .index = i})

            Using rangeCellWrapper = Wrap(Of Excel.Range)(sheet.Cells(startingRowIndex, startingColumnIndex + column.index))
                'Assume DOT MATRIX PRINTER Font enumerations are in Pixels, Convert to Points
                Dim convertedExcelWidth As Double = (column.Column.Width * 72 / dpiXScale) * (CInt(rangeCellWrapper.WrappedObject.ColumnWidth) / CInt(rangeCellWrapper.WrappedObject.Width))
                ' Excel does not accept column widths above 255 characters.
                rangeCellWrapper.WrappedObject.ColumnWidth = Math.Min(convertedExcelWidth, 255)

                ' The column's default style is applied from the header cell down through the last
                ' data row. The header row is restyled afterwards.
                Using endWrapper = Wrap(Of Object)(sheet.Cells(rangeCellWrapper.WrappedObject.Row + numberOfRows, rangeCellWrapper.WrappedObject.Column))
                    Using rangeWrapper = Wrap(Of Excel.Range)(sheet.Range(rangeCellWrapper.WrappedObject, endWrapper.WrappedObject))

                        column.Column.DefaultCellStyle.ExportColumnFormattingToRange(rangeWrapper.WrappedObject)

                    End Using
                End Using
            End Using
        Next

        Using startWrapper = Wrap(Of Object)(sheet.Cells(startingRowIndex, startingColumnIndex)),
                    endWrapper = Wrap(Of Object)(sheet.Cells(startingRowIndex, startingColumnIndex + dataGridViewColumns.Count - 1))
            Using rangeWrapper = Wrap(Of Excel.Range)(sheet.Range(startWrapper.WrappedObject, endWrapper.WrappedObject))
                ' Assigning an array writes all headers in one call.
                rangeWrapper.WrappedObject.Value = dataGridViewColumns.Select(Function(ex) ex.ExcelColumnHeader).ToArray
                'Apply column format to header
                dataGridViewColumns.First.HeaderCellStyle.ExportColumnFormattingToRange(rangeWrapper.WrappedObject)
                'Display column headers with a dark blue interior and a white bold font
                Using interiorWrapper = Wrap(Of Excel.Interior)(rangeWrapper.WrappedObject.Interior), fontWrapper = Wrap(Of Excel.Font)(rangeWrapper.WrappedObject.Font)
                    interiorWrapper.WrappedObject.Color = Color.FromArgb(255, 22, 54, 92)

                    fontWrapper.WrappedObject.Color = Color.White
                    fontWrapper.WrappedObject.Bold = True
                End Using
                rangeWrapper.WrappedObject.WrapText = True


            End Using
        End Using
        Dim frozenColumn As ExcelColumn = dataGridViewColumns.Where(Function(c) c.IsFrozen).LastOrDefault
        If frozenColumn IsNot Nothing Then
            ' FreezePanes keeps everything above and left of the selected cell in view. Selecting
            ' row 2 after the last frozen column therefore fixes the header row and every column
            ' up to that one. Only the last frozen column matters.
            Using rW = Wrap(Of Excel.Range)(sheet.Range(MsOffice.GetExcelColumnReference(dataGridViewColumns.IndexOf(frozenColumn) + 2) & "2"))
                rW.WrappedObject.Select()
            End Using
            Using excelApp = Wrap(Of Excel.Application)(sheet.Application)
                Using activeWindow = Wrap(Of Excel.Window)(excelApp.WrappedObject.ActiveWindow)
                    activeWindow.WrappedObject.FreezePanes = True
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Gets the excel field names with columns mapped by index order. Duplicate header names get a numbered suffix.
    ''' </summary>
    ''' <param name="columns">The columns.</param>
    ''' <returns></returns>
    Private Function GetExcelFieldNamesWithColumns(columns As IEnumerable(Of ExcelColumn)) As List(Of Tuple(Of String, ExcelColumn))
        ' Headers are grouped ignoring case, numbered from 2 in Index order and given the casing
        ' of the first. For example, "Name", "name" and "NAME" at indexes 2, 5 and 7 become
        ' "Name", "Name_2" and "Name_3".
        Return columns.GroupBy(Function(col) col.ExcelColumnHeader.ToLower).SelectMany(Function(group) group.OrderBy(Function(col) col.Index).Select(Function(col, i) Tuple.Create(group.First.ExcelColumnHeader & If(i = 0, String.Empty, "_" & (i + 1).ToString()), col))).OrderBy(Function(tuple) tuple.Item2.Index).ToList()
    End Function

    ''' <summary>
    ''' Inserts the multiple rows.
    ''' </summary>
    ''' <param name="sheet">The sheet.</param>
    ''' <param name="insertionIndex">Index of the insertion.</param>
    ''' <param name="rowCount">The row count.</param>
    Private Sub InsertMultipleRows(sheet As Excel.Worksheet, insertionIndex As Integer, rowCount As Integer)
        ' Nothing is inserted for a count of zero.
        If Not rowCount = 0 Then
            Using rangeWrapper = Wrap(Of Excel.Range)(sheet.Cells(insertionIndex, 1))
                Using entireRowWrapper = Wrap(Of Excel.Range)(rangeWrapper.WrappedObject.EntireRow)
                    For index As Integer = 1 To rowCount
                        ' Each Insert shifts the rows below down by one, and this repeats rowCount
                        ' times.
                        entireRowWrapper.WrappedObject.Insert(Excel.XlInsertShiftDirection.xlShiftDown)
                    Next
                End Using
            End Using
            Using startCell = Wrap(Of Object)(sheet.Cells(insertionIndex, 1))
                Using endCell = Wrap(Of Object)(sheet.Cells(insertionIndex + rowCount - 1, 1))
                    Using rangeWrapper = Wrap(Of Excel.Range)(sheet.Range(startCell.WrappedObject, endCell.WrappedObject))
                        Using rowWrapper = Wrap(Of Excel.Range)(rangeWrapper.WrappedObject.EntireRow)
                            ' Inserted rows take on formatting from neighbouring rows. Clearing it
                            ' keeps the subgrid from inheriting the parent row's style.
                            rowWrapper.WrappedObject.ClearFormats()
                        End Using
                    End Using
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Bulk combines the ranges.
    ''' </summary>
    ''' <param name="excelApplication">The excel application pointer.</param>
    ''' <param name="rangesToCombine">The ranges to combine.</param>
    ''' <returns></returns>
    Private Function BulkCombineRanges(excelApplication As Excel.Application, rangesToCombine As List(Of ComWrapper.ComWrapper(Of Excel.Range))) As ComWrapper.ComWrapper(Of Excel.Range)
        Dim CombinedRangeWithOutCurrent As Func(Of Integer, ComWrapper.ComWrapper(Of Excel.Range), ComWrapper.ComWrapper(Of Excel.Range))
        ' The delegate is declared before it is assigned so that the lambda can call itself.
        CombinedRangeWithOutCurrent = Function(startingPoint, currentRange)
                                          If startingPoint >= rangesToCombine.Count Then
                                              Return currentRange
                                          Else
                                              ' ReSharper disable once PossibleNullReferenceException
                                              Using currentRange
                                                  Dim findNullOrVariable As Func(Of Integer, Object) = Function(inputPos) If(startingPoint + inputPos < rangesToCombine.Count, rangesToCombine(startingPoint + inputPos).WrappedObject, Type.Missing)
                                                  ' Application.Union accepts at most thirty ranges,
                                                  ' so each call joins the accumulated range with the
                                                  ' next 29 entries and pads the unused slots with
                                                  ' Type.Missing. With 60 ranges, the first call
                                                  ' starts from entry 0 and adds entries 1 to 29. The
                                                  ' second adds 30 to 58 and the third adds 59 alone.
                                                  ' The next step starts at 88 and returns the result.
                                                  Return CombinedRangeWithOutCurrent(startingPoint + 29, Wrap(Of Excel.Range)(excelApplication.Union(currentRange.WrappedObject, rangesToCombine(startingPoint).WrappedObject, findNullOrVariable(1), findNullOrVariable(2), findNullOrVariable(3), findNullOrVariable(4), findNullOrVariable(5), findNullOrVariable(6), findNullOrVariable(7), findNullOrVariable(8), findNullOrVariable(9), findNullOrVariable(10), findNullOrVariable(11), findNullOrVariable(12), findNullOrVariable(13), findNullOrVariable(14), findNullOrVariable(15), findNullOrVariable(16), findNullOrVariable(17), findNullOrVariable(18), findNullOrVariable(19), findNullOrVariable(20), findNullOrVariable(21), findNullOrVariable(22), findNullOrVariable(23), findNullOrVariable(24), findNullOrVariable(25), findNullOrVariable(26), findNullOrVariable(27), findNullOrVariable(28))))
                                              End Using
                                          End If
                                      End Function
        ' The list must hold at least one range. Entry 0 seeds the union, and a single range is
        ' returned as it is.
        Return CombinedRangeWithOutCurrent(1, rangesToCombine(0))
    End Function

    ''' <summary>
    ''' Converts the format to excel format.
    ''' </summary>
    ''' <param name="cellValueType">Type of the cell value.</param>
    ''' <param name="visualBasicFormat">The visual basic format.</param>
    ''' <returns></returns>
    Private Function ConvertFormatToExcelFormat(cellValueType As Type, visualBasicFormat As String) As String
        Dim culture = System.Globalization.CultureInfo.CurrentCulture
        ' This maps a .NET standard format string to an Excel number format for the current
        ' culture.
        Select Case cellValueType
            Case GetType(DateTime), GetType(Date), GetType(DateTime?), GetType(Date?)

                Dim dateFormat = culture.DateTimeFormat
                Select Case visualBasicFormat
                    Case "d" : Return dateFormat.ShortDatePattern
                    Case "D" : Return dateFormat.LongDatePattern
                    Case "f" : Return dateFormat.LongDatePattern & " " & dateFormat.ShortTimePattern
                    ' Excel needs AM/PM where .NET patterns use tt.
                    Case "F" : Return dateFormat.LongDatePattern & " " & dateFormat.LongTimePattern.Replace("tt", "AM/PM")
                    Case "g" : Return dateFormat.ShortDatePattern & " " & dateFormat.ShortTimePattern
                    Case "G" : Return dateFormat.ShortDatePattern & " " & dateFormat.LongTimePattern.Replace("tt", "AM/PM")
                    ' Any other date format, including none, gets the short date and long time
                    ' pattern, so date columns always receive a number format.
                    Case Else : Return dateFormat.ShortDatePattern & " " & dateFormat.LongTimePattern.Replace("tt", "AM/PM")
                End Select
            Case GetType(Double), GetType(Decimal), GetType(Double?), GetType(Decimal?), GetType(Integer), GetType(Integer?), GetType(Long), GetType(Long?)
                If Not String.IsNullOrEmpty(visualBasicFormat) Then
                    Dim numberFormat = culture.NumberFormat
                    Dim vbPrecision As Integer?
                    If visualBasicFormat.Length > 1 Then
                        vbPrecision.TryParse(visualBasicFormat.Substring(1))
                    End If

                    Select Case visualBasicFormat(0)
                        Case "C"c
                            ' For a culture with symbol "$", group separator ",", group size 3 and
                            ' decimal ".", the format "C2" yields "$#,##0.00". Without a
                            ' precision, the culture's currency digits are used.
                            Return numberFormat.CurrencySymbol & "#" & numberFormat.CurrencyGroupSeparator & "0".PadLeft(numberFormat.CurrencyGroupSizes.FirstOrDefault, "#"c) & numberFormat.CurrencyDecimalSeparator & String.Empty.PadLeft(If(vbPrecision.HasValue, vbPrecision.GetValueOrDefault(), numberFormat.CurrencyDecimalDigits), "0"c)

                        Case "D"c
                            ' "D5" yields "00000", while "D" with no precision yields an empty
                            ' format.
                            Return String.Empty.PadLeft(vbPrecision.GetValueOrDefault, "0"c)

                        Case "F"c
                            ' For a culture with ".", "F2" yields "0.00". No precision, or a
                            ' precision of zero, drops the decimal part.
                            Return "0" & If(vbPrecision.GetValueOrDefault > 0, numberFormat.NumberDecimalSeparator & String.Empty.PadLeft(vbPrecision.Value, "0"c), String.Empty)

                        Case "N"c
                            ' For a culture with "," groups of 3 and ".", "N2" yields "#,##0.00".
                            ' No precision, or a precision of zero, drops the decimal part.
                            Return "#" & numberFormat.NumberGroupSeparator & "0".PadLeft(numberFormat.NumberGroupSizes.FirstOrDefault, "#"c) & If(vbPrecision.HasValue AndAlso vbPrecision.Value > 0, numberFormat.NumberDecimalSeparator & String.Empty.PadLeft(vbPrecision.GetValueOrDefault, "0"c), String.Empty)

                        Case "P"c
                            ' This returns "0%" with the culture's percent symbol, and the
                            ' precision is ignored.
                            Return 0 & numberFormat.PercentSymbol

                    End Select
                End If
            Case Else
        End Select

        ' Other formats are copied section by section, with apostrophes removed and the text
        ' between 0 and # placeholders, decimal points and group separators quoted as literals.
        ' For example, "0 kg" becomes ""0" kg" and "0.0" becomes ""0"".""0"".
        ' Numeric types with no format get Nothing.
        If String.IsNullOrEmpty(visualBasicFormat) Then Return Nothing
        Dim cSharpFormats As IEnumerable(Of String) = visualBasicFormat.Replace("'", String.Empty).Split({";"c}).Select(Function(ss) Chr(34) & System.Text.RegularExpressions.Regex.Replace(ss, "[0#.,]", Function(m) Chr(34) & m.Value & Chr(34)) & Chr(34))
        Return String.Join(";", cSharpFormats)
    End Function

    ''' <summary>
    ''' Translates the type to data table type.
    ''' </summary>
    ''' <param name="columnType">Type of the column.</param>
    ''' <returns></returns>
    Private Function TranslateTypeToDataTableType(columnType As Type) As DataTypeEnum
        ' Nullable types map like their underlying type. Nothing and unlisted types become wide
        ' text.
        Select Case If(columnType Is Nothing, Nothing, If(Nullable.GetUnderlyingType(columnType), columnType))
            Case GetType(Boolean) : Return DataTypeEnum.adBoolean

            Case GetType(System.Byte) : Return DataTypeEnum.adTinyInt

            Case GetType(System.Int16), GetType(Short) : Return DataTypeEnum.adSmallInt

            Case GetType(System.Int32), GetType(Integer) : Return DataTypeEnum.adInteger

            Case GetType(System.Int64) : Return DataTypeEnum.adBigInt

            Case GetType(System.Single) : Return DataTypeEnum.adSingle

            Case GetType(System.Double) : Return DataTypeEnum.adDouble

            Case GetType(System.Decimal) : Return DataTypeEnum.adCurrency
            Case GetType(System.DateTime), GetType(Date) : Return DataTypeEnum.adDBTimeStamp

            Case GetType(System.Char) : Return DataTypeEnum.adChar
            Case GetType(System.String) : Return DataTypeEnum.adVarWChar
            Case Else : Return DataTypeEnum.adVarWChar
        End Select
    End Function

#End Region

#Region "Public Enums"
    Public Enum ExportSortOrder
        Ascending
        Descending
    End Enum
#End Region

#Region "Public Classes"

#Region "Excel Column Classes"

    ''' <summary>
    ''' An excel column, it holds the metadata values needed to place cell content and column header data into excel.
    ''' </summary>
    Public MustInherit Class ExcelColumn
        ''' <summary>
        ''' Each subclass decides how a cell's value is read from its DataboundItem.
        ''' </summary>
        Public MustOverride Function GetDataboundProperty(Of TType)(component As ExcelCell(Of TType)) As Object

        Protected Sub New(headerText As String, expectedType As Type, headerCellStyle As ExcelColumnFormatting, defaultCellStyle As ExcelColumnFormatting, index As Integer, width As Integer, isFrozen As Boolean)
            Me.ExcelColumnHeader = headerText
            Me.ExpectedType = expectedType

            Me.HeaderCellStyle = headerCellStyle
            Me.DefaultCellStyle = defaultCellStyle

            Me.Index = index
            Me.Width = width
            Me.IsFrozen = isFrozen

        End Sub

        Public Property ExcelColumnHeader As String
        Public Property ExpectedType As System.Type

        Public Property HeaderCellStyle As ExcelColumnFormatting
        Public Property DefaultCellStyle As ExcelColumnFormatting

        'Fake columns will have index -1
        Public Property Index As Integer
        Public Property Width As Integer
        Public Property IsFrozen As Boolean
    End Class

    ''' <summary>
    ''' The source type of an Excel Column, it returns information yielded by an objects property based upon a text value.
    ''' </summary>
    Public Class DataPropertyNameExcelColumn 'Property grouped excel column
        Inherits ExcelColumn

        Public Sub New(linkedPropertyDescriptor As BusinessEntityPropertyDescriptor, displayIndex As Integer, Optional format As String = Nothing)
            ' The column's ExpectedType is the property's own type, so the recordset field takes
            ' its values as they are. The width is fixed at 100.
            Me.New(linkedPropertyDescriptor.FriendlyName, linkedPropertyDescriptor.Type, New ExcelColumnFormatting(format, GetType(String)), New ExcelColumnFormatting(format, linkedPropertyDescriptor.Type), displayIndex, linkedPropertyDescriptor.Name, 100, False)
        End Sub
        Public Sub New(headerText As String, expectedType As Type, headerCellStyle As ExcelColumnFormatting, defaultCellStyle As ExcelColumnFormatting, index As Integer, databoundPropertyName As String, width As Integer, isFrozen As Boolean)
            MyBase.New(headerText, expectedType, headerCellStyle, defaultCellStyle, index, width, isFrozen)
            Me.DataboundPropertyName = databoundPropertyName
        End Sub
        Public Overrides Function GetDataboundProperty(Of TType)(component As ExcelCell(Of TType)) As Object
            Dim pd = GetPropertyDescriptor(component.DataboundItem)
            Return If(pd Is Nothing, Nothing, pd.GetValue(component.DataboundItem))
        End Function

        Private Function GetPropertyDescriptor(objectToExtractFrom As Object) As ComponentModel.PropertyDescriptor
            'Could cause a null data member to become null
            Static propertyDescriptorDictionary As New Dictionary(Of Type, ComponentModel.PropertyDescriptor)
            Dim propertyDescriptor As ComponentModel.PropertyDescriptor = Nothing
            ' Static locals belong to each column instance. Descriptors are cached per item type,
            ' including a Nothing result when no property has the name, so a missing property
            ' stays missing for that type. DataboundItem must not be Nothing.
            If Not propertyDescriptorDictionary.TryGetValue(objectToExtractFrom.GetType, propertyDescriptor) Then
                propertyDescriptor = ComponentModel.TypeDescriptor.GetProperties(objectToExtractFrom).OfType(Of ComponentModel.PropertyDescriptor).FirstOrDefault(Function(pd) String.Equals(pd.Name, DataboundPropertyName))
                propertyDescriptorDictionary.Add(objectToExtractFrom.GetType(), propertyDescriptor)
            End If

            Return propertyDescriptor
        End Function

        Public Property DataboundPropertyName As String
    End Class

    ''' <summary>
    ''' The source type of an Excel Column, expects a function which will yield a property when passed 
    ''' </summary>
    ''' <typeparam name="TFunctionInput">The type of the function input.</typeparam>
    Public Class DataFunctionExcelColumn(Of TFunctionInput) 'Property derived excel column
        Inherits ExcelColumn

        Public Sub New(headerText As String, expectedType As Type, format As String, index As Integer, dataFunction As Func(Of TFunctionInput, Object), width As Integer, isFrozen As Boolean)
            MyBase.New(headerText, expectedType, New ExcelColumnFormatting(format, GetType(String)), New ExcelColumnFormatting(format, expectedType), index, width, isFrozen)
            Me.m_DataFunction = dataFunction
        End Sub
        Public Overrides Function GetDataboundProperty(Of TType)(component As ExcelCell(Of TType)) As Object
            Dim cast As TFunctionInput = ObjectExtensions.AsType(Of TFunctionInput)(component.DataboundItem)
            ' Items that AsType cannot convert fail with the source and target type names instead
            ' of reaching the data function.
            If cast Is Nothing Then
                Dim sourceTypeName As String = If(CObj(component.DataboundItem) Is Nothing, "Nothing", CObj(component.DataboundItem).GetType.Name)
                Throw New InvalidCastException("Unable to extract object of type """ & sourceTypeName & """ to """ & GetType(TFunctionInput).Name & """")
            End If
            Return DataFunction.Invoke(cast)
        End Function

        Private m_DataFunction As Func(Of TFunctionInput, Object)
        Public ReadOnly Property DataFunction As Func(Of TFunctionInput, Object)
            Get
                Return m_DataFunction
            End Get
        End Property
    End Class

#End Region

    ''' <summary>
    ''' An excel cell, it holds the information needed to generate an single item or collection of items in an excel worksheet, with all needed formatting.
    ''' It exposes a range wrapper for excel because all the items must be separately traversible.
    ''' </summary>
    ''' <typeparam name="TType">The type of the individual cell item.</typeparam>
    Public Class ExcelCell(Of TType)
        Public Sub New(dataBoundItem As TType, currentCellStyle As ExcelColumnFormatting, excelRowFormatting As ExcelRowFormatting, rowIndex As Integer, columnIndex As Integer)
            Me.ExcelColumnFormattingStyle = currentCellStyle
            Me.ExcelRowFormatting = excelRowFormatting

            Me.DataboundItem = dataBoundItem
            Me.RowIndex = rowIndex
            Me.ColumnIndex = columnIndex
        End Sub
        Public Property ExcelColumnFormattingStyle As ExcelColumnFormatting
        Public Property ExcelRowFormatting As ExcelRowFormatting
        Public Property DataboundItem As TType
        Public Property RowIndex As Integer

        Public Property ColumnIndex As Integer
    End Class

    ''' <summary>
    ''' An excel row fomatting element, it holds certain common formatting elements that may occur on a row during certain operations, to enable quick iteration.
    ''' </summary>
    <CLSCompliant(False)>
    Public Structure ExcelRowFormatting

        Public Sub New(isBold As Boolean, isStruckout As Boolean, foreColor As Color, backColor As Color)
            Me.IsCellBold = isBold
            Me.IsCellStruckOut = isStruckout
            Me.ForeColor = foreColor
            Me.BackColor = backColor
        End Sub
        Public Sub New(cellFormattingsToSummarize As List(Of ExcelRowFormatting))
            ' A summary needs at least one cell.
            If cellFormattingsToSummarize.IsNullOrEmpty Then Throw New NullReferenceException("cellFormattingsToSummarize cannot be nothing or empty.")

            ' A row is bold or struck out only when more than half of its cells are. For example,
            ' 3 of 5 gives bold, but 2 of 4 does not.
            Me.IsCellBold = cellFormattingsToSummarize.Where(Function(r) r.IsCellBold).Count > (cellFormattingsToSummarize.Count / 2)
            Me.IsCellStruckOut = cellFormattingsToSummarize.Where(Function(r) r.IsCellStruckOut).Count > (cellFormattingsToSummarize.Count / 2)

            ' The most frequent colour wins. On a tie, the colour met first in the list wins.
            Me.BackColor = cellFormattingsToSummarize.GroupBy(Function(c) c.BackColor).Select(Function(c) c.ToList).OrderByDescending(Function(c) c.Count).First.First.BackColor
            Me.ForeColor = cellFormattingsToSummarize.GroupBy(Function(c) c.ForeColor).Select(Function(c) c.ToList).OrderByDescending(Function(c) c.Count).First.First.ForeColor
        End Sub

        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property IsCellBold As Boolean
        Public Property IsCellStruckOut As Boolean

        Public Sub ApplyFormattingToRange(range As Excel.Range)
            ' Color.Empty leaves the range's colour unchanged. Bold and strikethrough are only
            ' ever set, never cleared.
            If Not ForeColor = Color.Empty Then range.Font.Color = ForeColor
            If Not BackColor = Color.Empty Then range.Interior.Color = BackColor
            If IsCellBold Then range.Font.Bold = True
            If IsCellStruckOut Then range.Font.Strikethrough = True
        End Sub

    End Structure

    ''' <summary>
    ''' An excel column fomatting element, it holds certain common formatting elements that may occur on a colum header or an individual cell or a group of cells.
    ''' </summary>
    <CLSCompliant(False)>
    Public Structure ExcelColumnFormatting

        Public Sub New(format As String, expectedType As Type, Optional horizontalAlignment As HorizontalAlignmentType? = Nothing, Optional verticalAlignment As VerticleAlignmentType? = Nothing)
            If horizontalAlignment.HasValue Then Me.HorizontalAlignment = horizontalAlignment.Value
            If verticalAlignment.HasValue Then Me.VerticalAlignment = verticalAlignment.Value
            ' Orientation defaults to horizontal, so it is always written. Alignments are written
            ' only when given.
            Me.Orientation = OrientationType.xlHorizontal
            Me.Format = format
            ' Nullable types are unwrapped so that Date? formats like Date.
            Me.ExpectedType = If(expectedType Is Nothing, Nothing, If(Nullable.GetUnderlyingType(expectedType), expectedType))
        End Sub

        Public Property HorizontalAlignment As HorizontalAlignmentType?
        Public Property VerticalAlignment As VerticleAlignmentType?

        Public Property Orientation As OrientationType?

        Public Property Format As String
        Public Property ExpectedType As Type

        Public Sub ExportColumnFormattingToRange(range As Excel.Range)
            If HorizontalAlignment.HasValue Then range.HorizontalAlignment = HorizontalAlignment
            If VerticalAlignment.HasValue Then range.VerticalAlignment = VerticalAlignment
            If Orientation.HasValue Then range.Orientation = Orientation

            ' NumberFormat is always assigned, even when the conversion returns Nothing.
            range.NumberFormat = ConvertFormatToExcelFormat(ExpectedType, Format)
        End Sub

        Public Enum HorizontalAlignmentType
            xlCenter = -4108
            xlDistributed = -4117
            xlJustify = -4130
            xlLeft = -4131
            xlRight = -4152
        End Enum
        Public Enum VerticleAlignmentType
            xlCenter = -4108
            xlDistributed = -4117
            xlJustify = -4130
            xlTop = -4160
            xlBottom = -4107
        End Enum
        Public Enum OrientationType
            xlDownard = -4170
            xlHorizontal = -4128
            xlUpward = -4171
            xlVerticle = -4166
        End Enum

    End Structure

#End Region

End Module
