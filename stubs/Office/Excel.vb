' Stand-in for the Excel interop assembly (Microsoft.Office.Interop.Excel): there is no Excel and no
' COM here. Workbooks, sheets, cell values and formats are held in memory; Workbook.SaveCopyAs writes
' them to a real .xlsx file through EPPlus. Only the members that the library calls are here.
Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
    End Enum

    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
    End Enum

    Public Class Application
        Public Sub New()
            Workbooks = New Workbooks(Me)
            ActiveWindow = New Window(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property ActiveWindow As Window
        ''' <summary>
        ''' A fixed value here; Excel reports the version that is running.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property Visible As Boolean
        Public Property UserControl As Boolean
        Public Property DisplayAlerts As Boolean = True
        Friend Property ActiveSheet As Worksheet

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Joins the areas of the given ranges; Type.Missing and Nothing are passed over.</summary>
        Public Function Union(Arg1 As Range, Arg2 As Range, ParamArray otherRanges() As Object) As Range
            Dim areas As New List(Of Range.Area)(Arg1.Areas)
            For Each r In {Arg2}.Concat(otherRanges.OfType(Of Range))
                If r.Sheet IsNot Arg1.Sheet Then Throw New ArgumentException("Ranges of a union must be on one sheet.")
                areas.AddRange(r.Areas)
            Next
            Return New Range(Arg1.Sheet, areas)
        End Function

        Public Sub Quit()
            Workbooks.Close()
        End Sub
    End Class

    Public Class Window
        Private ReadOnly m_Application As Application

        Friend Sub New(application As Application)
            m_Application = application
        End Sub

        ''' <summary>Freezes the active sheet above and left of its selected cell.</summary>
        Public Property FreezePanes As Boolean
            Get
                Return m_Application.ActiveSheet IsNot Nothing AndAlso m_Application.ActiveSheet.FrozenAt IsNot Nothing
            End Get
            Set(value As Boolean)
                Dim sheet = m_Application.ActiveSheet
                ' Before any Range.Select on the sheet, Selection is Nothing, so setting True
                ' freezes nothing; Excel always has an active cell to freeze at.
                If sheet IsNot Nothing Then sheet.FrozenAt = If(value, sheet.Selection, Nothing)
            End Set
        End Property
    End Class

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly m_Application As Application
        Private ReadOnly m_Workbooks As New List(Of Workbook)

        Friend Sub New(application As Application)
            m_Application = application
        End Sub

        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' The number comes from the count of open books, so a name can repeat after a Close,
            ' while Excel keeps counting up; Template is ignored.
            Dim book As New Workbook(m_Application, Me, "Book" & (m_Workbooks.Count + 1))
            m_Workbooks.Add(book)
            Return book
        End Function

        Friend Sub Remove(book As Workbook)
            m_Workbooks.Remove(book)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Workbooks.Count
            End Get
        End Property

        Public Sub Close()
            For Each book In m_Workbooks.ToList
                book.Close()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Workbooks.ToList.GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_Workbooks As Workbooks

        Friend Sub New(application As Application, workbooks As Workbooks, name As String)
            m_Workbooks = workbooks
            FullName = name
            Sheets = New Sheets(application)
            Sheets.Add()
        End Sub

        Public ReadOnly Property Sheets As Sheets
        Public ReadOnly Property FullName As String
        Public Property Saved As Boolean

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property

        ''' <summary>Writes the sheets' cells, with their number formats, fonts, fills and column widths, to an .xlsx file.</summary>
        Public Sub SaveCopyAs(Filename As Object)
            Using package As New ExcelPackage()
                For Each sheet As Worksheet In Sheets
                    sheet.WriteTo(package.Workbook.Worksheets.Add(sheet.Name))
                Next
                package.SaveAs(New FileInfo(CStr(Filename)))
            End Using
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            ' The arguments are ignored and nothing is written, whereas Excel saves the book first
            ' when SaveChanges is True.
            m_Workbooks.Remove(Me)
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly m_Application As Application
        Private ReadOnly m_Sheets As New List(Of Worksheet)

        Friend Sub New(application As Application)
            m_Application = application
        End Sub

        ''' <summary>Adds a worksheet and makes it the active one.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Before, After, Count and Type are ignored: one sheet always goes at the end, whereas
            ' Excel puts a new sheet before the active one by default.
            Dim number As Integer = 1
            Do While m_Sheets.Any(Function(s) s.Name = "Sheet" & number)
                number += 1
            Loop
            Dim sheet As New Worksheet(m_Application, Me, "Sheet" & number)
            m_Sheets.Add(sheet)
            m_Application.ActiveSheet = sheet
            Return sheet
        End Function

        Friend Sub Remove(sheet As Worksheet)
            If m_Sheets.Count = 1 Then Throw New InvalidOperationException("A workbook must contain at least one visible worksheet.")
            m_Sheets.Remove(sheet)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Sheets.Count
            End Get
        End Property

        ''' <summary>Enumerates a snapshot, so that a sheet can be deleted during the loop.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Sheets.ToList.GetEnumerator()
        End Function
    End Class

    Public Class PageSetup
        Public Property LeftHeader As String
        Public Property RightHeader As String
    End Class

    Public Class Outline
        Public Property ShownRowLevels As Integer

        Public Function ShowLevels(Optional RowLevels As Object = Nothing, Optional ColumnLevels As Object = Nothing) As Object
            ' Only the number is kept, with no rows hidden and nothing written by SaveCopyAs,
            ' whereas Excel collapses the outline to that level.
            If RowLevels IsNot Nothing Then ShownRowLevels = CInt(RowLevels)
            Return Nothing
        End Function
    End Class

    ''' <summary>The value and the formats of one cell.</summary>
    Friend Class Cell
        Public Value As Object
        Public NumberFormat As String
        Public Bold As Boolean
        Public Strikethrough As Boolean
        Public FontColor As Color?
        Public InteriorColor As Color?
        Public InteriorColorIndex As Integer?
        Public WrapText As Boolean
        Public HorizontalAlignment As Object
        Public VerticalAlignment As Object
        Public Orientation As Object
        Public Border As Boolean
        Public BorderColor As Color?

        Public Sub ClearFormats()
            Dim value As Object = Me.Value
            Dim blank As New Cell
            blank.Value = value
            Array.ForEach(GetType(Cell).GetFields(), Sub(f) f.SetValue(Me, f.GetValue(blank)))
        End Sub
    End Class

    Public Class Worksheet
        Friend Const MAX_ROWS As Integer = 1048576
        Friend Const MAX_COLUMNS As Integer = 16384
        Friend Const DEFAULT_COLUMN_WIDTH As Double = 8.43

        Private ReadOnly m_Sheets As Sheets
        Friend ReadOnly Cells_ As New Dictionary(Of Tuple(Of Integer, Integer), Cell)
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)
        Friend ReadOnly RowOutlineLevels As New Dictionary(Of Integer, Integer)
        Friend Selection As Tuple(Of Integer, Integer)
        Friend FrozenAt As Tuple(Of Integer, Integer)

        Friend Sub New(application As Application, sheets As Sheets, name As String)
            Me.Application = application
            m_Sheets = sheets
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Any text is accepted, whereas Excel rejects a name another sheet holds or one longer
        ''' than 31 characters.
        ''' </summary>
        Public Property Name As String
        Public ReadOnly Property Application As Application
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property Outline As New Outline

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MAX_ROWS, MAX_COLUMNS)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        ''' <summary>A range from an address ("A2", "A1:C3") or a Range, or the block spanning two of them.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first As Range.Area = ToArea(Cell1)
                If Cell2 Is Nothing OrElse Cell2 Is Type.Missing Then Return New Range(Me, {first})
                Dim second As Range.Area = ToArea(Cell2)
                Return New Range(Me, Math.Min(first.Row1, second.Row1), Math.Min(first.Column1, second.Column1), Math.Max(first.Row2, second.Row2), Math.Max(first.Column2, second.Column2))
            End Get
        End Property

        Private Function ToArea(cell As Object) As Range.Area
            If TypeOf cell Is Range Then Return DirectCast(cell, Range).Areas(0)
            ' Only plain addresses such as A2 or A1:C3 are read; Excel also takes $ signs, whole
            ' rows or columns such as A:A, and names.
            Dim parts = CStr(cell).Split(":"c).Select(AddressOf ParseAddress).ToList
            Return New Range.Area(parts.First.Item1, parts.First.Item2, parts.Last.Item1, parts.Last.Item2)
        End Function

        Private Shared Function ParseAddress(address As String) As Tuple(Of Integer, Integer)
            Dim letters = address.TakeWhile(Function(ch) Char.IsLetter(ch)).ToArray
            Dim column = letters.Aggregate(0, Function(total, ch) total * 26 + (Asc(Char.ToUpperInvariant(ch)) - 64))
            Return Tuple.Create(Integer.Parse(address.Substring(letters.Length)), column)
        End Function

        Public Sub Delete()
            m_Sheets.Remove(Me)
        End Sub

        Friend Function GetCell(row As Integer, column As Integer, create As Boolean) As Cell
            Dim key = Tuple.Create(row, column)
            Dim found As Cell = Nothing
            If Not Cells_.TryGetValue(key, found) AndAlso create Then
                found = New Cell
                Cells_(key) = found
            End If
            Return found
        End Function

        ''' <summary>
        ''' Alignments, orientation and ColorIndex fills held on cells are not written, so the file
        ''' lacks them, unlike a book saved by Excel.
        ''' </summary>
        Friend Sub WriteTo(target As ExcelWorksheet)
            For Each entry In Cells_
                Dim cell = entry.Value
                Dim c = target.Cells(entry.Key.Item1, entry.Key.Item2)
                If cell.Value IsNot Nothing AndAlso cell.Value IsNot DBNull.Value Then c.Value = cell.Value
                If Not String.IsNullOrEmpty(cell.NumberFormat) Then c.Style.Numberformat.Format = cell.NumberFormat
                c.Style.Font.Bold = cell.Bold
                c.Style.Font.Strike = cell.Strikethrough
                c.Style.WrapText = cell.WrapText
                If cell.FontColor.HasValue Then c.Style.Font.Color.SetColor(cell.FontColor.Value)
                If cell.InteriorColor.HasValue Then
                    c.Style.Fill.PatternType = Style.ExcelFillStyle.Solid
                    c.Style.Fill.BackgroundColor.SetColor(cell.InteriorColor.Value)
                End If
                If cell.Border Then c.Style.Border.BorderAround(Style.ExcelBorderStyle.Thin, If(cell.BorderColor, Color.Black))
            Next
            For Each width In ColumnWidths
                target.Column(width.Key).Width = width.Value
            Next
            For Each level In RowOutlineLevels
                target.Row(level.Key).OutlineLevel = level.Value
            Next
            If FrozenAt IsNot Nothing Then target.View.FreezePanes(FrozenAt.Item1, FrozenAt.Item2)
            target.HeaderFooter.OddHeader.LeftAlignedText = If(PageSetup.LeftHeader, String.Empty)
            target.HeaderFooter.OddHeader.RightAlignedText = If(PageSetup.RightHeader, String.Empty)
        End Sub
    End Class

End Namespace
