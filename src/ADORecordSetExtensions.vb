' Extension methods that build ADO recordset columns from .NET types and copy a recordset into a
' new Excel worksheet. GetColumnDataType picks an ADO type, and the AppendColumn overloads add a
' field of a given type with nullable and updatable attributes. ExportToExcel writes the field
' names to row 1 and the rows from row 2 on through Excel's CopyFromRecordset. Export failures
' surface as ADORecordSetException, whose ExceptionSource separates the old-Excel-version case
' from every other error.
Imports ADODB
Imports ADODB.FieldAttributeEnum
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices

Imports Microsoft.Office.Interop.Excel

<HideModuleName()>
Public Module ADORecordSetExtensions

    ''' <summary>
    ''' Set on every column appended through AppendColumn, so each new field accepts nulls and is
    ''' marked updatable.
    ''' </summary>
    Private Const s_FieldAttr As FieldAttributeEnum = FieldAttributeEnum.adFldIsNullable Or FieldAttributeEnum.adFldUpdatable


    ''' <summary>
    ''' Returns the ADODB.DataTypeEnum that corresponds to the specified data type.
    ''' </summary>
    <CLSCompliant(False)>
    <Extension()>
    Function GetColumnDataType(recordSet As Recordset, columnType As Type) As DataTypeEnum

        Dim dataTypeEnum As DataTypeEnum

        ' Types are matched by exact identity, so Integer?, enums, String, Nothing and any
        ' unlisted type all fall through to adVarWChar; for example GetType(Decimal) gives
        ' adCurrency, while GetType(Integer?) gives adVarWChar.
        If (columnType Is GetType(Boolean)) Then
            dataTypeEnum = DataTypeEnum.adBoolean
        ElseIf (columnType Is GetType(Byte)) Then
            dataTypeEnum = DataTypeEnum.adTinyInt
        ElseIf (columnType Is GetType(Int16)) Then
            dataTypeEnum = DataTypeEnum.adSmallInt
        ElseIf (columnType Is GetType(Int32)) Then
            dataTypeEnum = DataTypeEnum.adInteger
        ElseIf (columnType Is GetType(Int64)) Then
            dataTypeEnum = DataTypeEnum.adBigInt
        ElseIf (columnType Is GetType(Single)) Then
            dataTypeEnum = DataTypeEnum.adSingle
        ElseIf (columnType Is GetType(Double)) Then
            dataTypeEnum = DataTypeEnum.adDouble
        ElseIf (columnType Is GetType(Decimal)) Then
            dataTypeEnum = DataTypeEnum.adCurrency
        ElseIf (columnType Is GetType(DateTime)) Then
            dataTypeEnum = DataTypeEnum.adDBDate
        ElseIf (columnType Is GetType(Char)) Then
            dataTypeEnum = DataTypeEnum.adChar
        Else
            dataTypeEnum = DataTypeEnum.adVarWChar
        End If

        Return dataTypeEnum

    End Function


    ''' <remarks>Not Implemented</remarks>
    <CLSCompliant(False)>
    <Extension()>
    Function GetColumnDataType(recordSet As Recordset, propertyDescriptor As BusinessEntityPropertyDescriptor) As DataTypeEnum

        Throw New NotImplementedException("RecordSet.GetColumnDataType(BusinessEntityPropertyDescriptor) has not been implemented.")

    End Function


    ''' <summary>
    ''' Both public overloads go through here. The length reaches Fields.Append only for adVarWChar
    ''' and is ignored for every other type. The attributes are set afterwards by looking the new
    ''' field up by name.
    ''' </summary>
    Private Sub AppendColumn(recordSet As Recordset, _
                                    columnName As String, _
                                    columnDataType As DataTypeEnum, _
                                    columnLength As Integer)

        If (columnDataType.Equals(DataTypeEnum.adVarWChar)) Then
            recordSet.Fields.Append(columnName, columnDataType, columnLength)
        Else
            recordSet.Fields.Append(columnName, columnDataType)
        End If

        recordSet.Fields(columnName).Attributes = s_FieldAttr
    End Sub

    ''' <summary>
    ''' Append a column to a RecordSet.
    ''' </summary>
    <CLSCompliant(False)>
    <Extension()>
    Public Sub AppendColumn(recordSet As Recordset, columnName As String, columnDataType As DataTypeEnum)

        ' Sets strings to 300.
        AppendColumn(recordSet, columnName, columnDataType, 300)

    End Sub

    ''' <summary>
    ''' Append a string column to a RecordSet.
    ''' </summary>
    <CLSCompliant(False)>
    <Extension()>
    Public Sub AppendStringColumn(recordSet As Recordset, _
                                  columnName As String, _
                                  columnLength As Integer)

        ' Always uses adVarWChar, so the caller's length is applied instead of the fixed 300 that
        ' AppendColumn passes.
        AppendColumn(recordSet, columnName, DataTypeEnum.adVarWChar, columnLength)

    End Sub


    ''' <summary>
    ''' Opens a visible Excel instance, writes the recordset into a single fresh sheet, formats it
    ''' and leaves Excel open for the user; CopyFromRecordset copies from the recordset's current
    ''' record onward.
    ''' </summary>
    <CLSCompliant(False)>
    <Extension()>
    Public Sub ExportToExcel(recordSetToExport As Recordset)

        Dim objExcel As New Microsoft.Office.Interop.Excel.Application
        Dim objWkb As Workbook
        Dim objWks As Worksheet

        Dim Row As Integer
        Dim C As Integer


        Try
            '*** Create new workbook and worksheet.
            objWkb = objExcel.Workbooks.Add
            ' Keeping the new sheet in objWks lets the loop below delete every other sheet by
            ' reference, leaving it as the workbook's only sheet.
            objWks = DirectCast(objWkb.Worksheets.Add, Worksheet) 'Must make a sheet reference now.

            '*** Remove extra worksheets.
            For Each objSheet As Worksheet In objWkb.Worksheets
                If objSheet IsNot objWks Then objSheet.Delete()
            Next
            objExcel.Application.Visible = True

            '*** Output column headings
            Row = 1


            '*** Centre output
            objWks.Columns.HorizontalAlignment = 2

            '*** Create heading bar and centre
            With DirectCast(objWks.Rows(Row), Range)
                ' Row 1 is formatted before the headings are written, and the values written into
                ' it later keep this font and fill.
                .Font.Color = RGB(255, 255, 255)
                .Font.Bold = True
                .Interior.ColorIndex = 5
            End With


            '*** Output the data
            If recordSetToExport.State = 0 Then
                ' A State of 0 leads to Open with no arguments, which relies on the source and
                ' connection the recordset already holds; an open recordset is used as it is.
                recordSetToExport.Open()
            End If

            Dim Header(recordSetToExport.Fields.Count) As String

            '*** Loop through the Field names.
            For C = 0 To (recordSetToExport.Fields.Count - 1)
                ' Field indexes start at 0 but Excel cells start at 1, so field C goes to column C
                ' + 1 and field 0 lands in A1.
                objWks.Cells(Row, C + 1) = recordSetToExport.Fields(C).Name
                DirectCast(objWks.Cells(Row, C + 1), Range).BorderAround(1, XlBorderWeight.xlThin, CType(16, XlColorIndex))
            Next

            Row = 2

            '*** Check if we have at least Excel 2000 or above, CopyFromRecordSet doesn't work with version 7.0 (1997).
            If Val(Mid(objExcel.Version, 1, InStr(1, objExcel.Version, ".") - 1)) <= 8 Then
                ' Reached when the digits before the first dot of objExcel.Version are 8 or less:
                ' "16.0" gives 16 and continues, while "8.0" gives 8 and throws; the catch below
                ' rethrows this exception unchanged.
                Throw New ADORecordSetException("You must use excel 2000 or above; operation can not continue.") With _
                    {.ExceptionSource = ADORecordSetException.ExceptionSourceEnum.OldExcelVersion}
            Else
                '*** Export recordSet to Excel.
                Dim copiedRows As Integer = objWks.Range("A" & Row).CopyFromRecordset(recordSetToExport)

                '*** Set border style around copied data
                If copiedRows > 0 Then
                    ' CopyFromRecordset returns the number of rows copied, so the bordered block
                    ' starts at A2 and spans copiedRows rows and one column per field; 10 rows and
                    ' 3 fields give A2:C11. Zero rows skip this step.
                    objWks.Range("A" & Row).Resize(copiedRows, recordSetToExport.Fields.Count).Borders.LineStyle = XlLineStyle.xlContinuous
                End If
            End If


            '*** Add page header
            objWks.PageSetup.LeftHeader = "Page &[Page] of &[Pages]"

            '*** Add date and time to the page header
            objWks.PageSetup.RightHeader = DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString()

            '*** Perfom basic tidying up.
            objWks.Columns.AutoFit()
            objWks.Rows.AutoFit()


            ' With UserControl set, Excel stays open under the user's control after the references
            ' are dropped; nothing here closes the workbook or quits Excel.
            objExcel.UserControl = True

        Catch ex As Exception

            ' An ADORecordSetException, such as the old-version error, passes through as it is;
            ' any other exception is replaced by one that carries only its message and is marked
            ' ExceptionSourceEnum.Exception.
            If TypeOf ex Is ADORecordSetException Then
                Throw
            Else
                Throw New ADORecordSetException(ex.Message) With {.ExceptionSource = ADORecordSetException.ExceptionSourceEnum.Exception}
            End If

        Finally
            ' Clearing these variables makes no explicit COM release, so freeing the Excel objects
            ' is left to the garbage collector.
            objWks = Nothing
            objWkb = Nothing
            objExcel = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' ExceptionSource stays at Exception, the first enum member, unless it is set; both throw
    ''' sites in ExportToExcel set it through an object initializer.
    ''' </summary>
    Public Class ADORecordSetException
        Inherits Exception

        Public Sub New(message As String)

            MyBase.New(message)

        End Sub

        Public m_ExceptionSource As ExceptionSourceEnum
        Public Property ExceptionSource() As ExceptionSourceEnum
            Get
                Return Me.m_ExceptionSource

            End Get
            Set(ByVal Value As ExceptionSourceEnum)
                Me.m_ExceptionSource = Value

            End Set
        End Property

        Public Enum ExceptionSourceEnum
            Exception
            OldExcelVersion
        End Enum

    End Class

End Module
