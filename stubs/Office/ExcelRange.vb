' Stand-in for the Excel interop assembly: Range and its Font, Interior and Borders, over the cells that
' a Worksheet of the stand-in holds in memory.
Imports System.Drawing

Namespace Microsoft.Office.Interop.Excel

    Public Class Range
        ''' <summary>Above this many cells a block is whole rows or columns: formats then go to the cells that exist.</summary>
        Private Const LARGEST_BLOCK_FILLED As Integer = 100000

        Friend Structure Area
            Public Row1, Column1, Row2, Column2 As Integer
            Public Sub New(row1 As Integer, column1 As Integer, row2 As Integer, column2 As Integer)
                Me.Row1 = row1 : Me.Column1 = column1 : Me.Row2 = row2 : Me.Column2 = column2
            End Sub
            Public Function Contains(row As Integer, column As Integer) As Boolean
                Return row >= Row1 AndAlso row <= Row2 AndAlso column >= Column1 AndAlso column <= Column2
            End Function
        End Structure

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Areas As List(Of Area)

        Friend Sub New(sheet As Worksheet, areas As IEnumerable(Of Area))
            Me.Sheet = sheet
            Me.Areas = areas.ToList
        End Sub

        Friend Sub New(sheet As Worksheet, row1 As Integer, column1 As Integer, row2 As Integer, column2 As Integer)
            Me.New(sheet, {New Area(row1, column1, row2, column2)})
        End Sub

        Private ReadOnly Property First As Area
            Get
                Return Areas(0)
            End Get
        End Property

        ''' <summary>Every cell of the range, or only the cells that exist where the range is whole rows or columns.</summary>
        Private Iterator Function GetCells(create As Boolean) As IEnumerable(Of Cell)
            For Each a In Areas
                ' Setting a format on a block of over 100000 cells, such as whole columns, reaches
                ' only cells that exist now, so values written later carry no format, unlike
                ' Excel, where the rows or columns keep it.
                If CLng(a.Row2 - a.Row1 + 1) * (a.Column2 - a.Column1 + 1) > LARGEST_BLOCK_FILLED OrElse Not create Then
                    For Each entry In Sheet.Cells_.Where(Function(e) a.Contains(e.Key.Item1, e.Key.Item2)).ToList
                        Yield entry.Value
                    Next
                Else
                    For r = a.Row1 To a.Row2
                        For c = a.Column1 To a.Column2
                            Yield Sheet.GetCell(r, c, True)
                        Next
                    Next
                End If
            Next
        End Function

        Friend Sub ApplyToCells(action As Action(Of Cell))
            For Each cell In GetCells(True)
                action(cell)
            Next
        End Sub

        Friend Function FirstCell() As Cell
            Return If(Sheet.GetCell(Row, Column, False), New Cell)
        End Function

        ''' <summary>A cell relative to the range's top-left one; with one index on whole rows or columns, that row or column.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim index As Integer = CInt(RowIndex)
                If ColumnIndex Is Nothing OrElse ColumnIndex Is Type.Missing Then
                    If First.Column1 = 1 AndAlso First.Column2 = Worksheet.MAX_COLUMNS Then Return New Range(Sheet, First.Row1 + index - 1, 1, First.Row1 + index - 1, Worksheet.MAX_COLUMNS)
                    If First.Row1 = 1 AndAlso First.Row2 = Worksheet.MAX_ROWS Then Return New Range(Sheet, 1, First.Column1 + index - 1, Worksheet.MAX_ROWS, First.Column1 + index - 1)
                    Dim width As Integer = First.Column2 - First.Column1 + 1
                    Return CellAt(First.Row1 + (index - 1) \ width, First.Column1 + (index - 1) Mod width)
                End If
                Return CellAt(First.Row1 + index - 1, First.Column1 + CInt(ColumnIndex) - 1)
            End Get
            Set(value As Object)
                DirectCast(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Private Function CellAt(row As Integer, column As Integer) As Range
            Return New Range(Sheet, row, column, row, column)
        End Function

        ''' <summary>One cell's value, or a two-dimensional array; set from a scalar, or from an array laid across the range.</summary>
        Public Property Value As Object
            Get
                If First.Row1 = First.Row2 AndAlso First.Column1 = First.Column2 Then Return FirstCell().Value
                ' The array is 0-based here, whereas Excel gives a 1-based one, so values(0, 0) is
                ' the top-left cell.
                Dim values(First.Row2 - First.Row1, First.Column2 - First.Column1) As Object
                For r = First.Row1 To First.Row2
                    For c = First.Column1 To First.Column2
                        Dim found = Sheet.GetCell(r, c, False)
                        values(r - First.Row1, c - First.Column1) = If(found Is Nothing, Nothing, found.Value)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                ' A one-dimensional array fills only the top row, leaving cells past its end as
                ' they were; Excel writes it into every row and puts #N/A in cells beyond it.
                If TypeOf value Is Array AndAlso DirectCast(value, Array).Rank = 1 Then
                    Dim values = DirectCast(value, Array)
                    For i = 0 To Math.Min(values.Length, First.Column2 - First.Column1 + 1) - 1
                        Sheet.GetCell(First.Row1, First.Column1 + i, True).Value = values.GetValue(i)
                    Next
                ElseIf TypeOf value Is Array Then
                    Dim values = DirectCast(value, Array)
                    For r = 0 To Math.Min(values.GetLength(0), First.Row2 - First.Row1 + 1) - 1
                        For c = 0 To Math.Min(values.GetLength(1), First.Column2 - First.Column1 + 1) - 1
                            Sheet.GetCell(First.Row1 + r, First.Column1 + c, True).Value = values.GetValue(r + values.GetLowerBound(0), c + values.GetLowerBound(1))
                        Next
                    Next
                Else
                    ApplyToCells(Sub(cell) cell.Value = value)
                End If
            End Set
        End Property

        ''' <summary>Copies the recordset's records, from the current one to the end, below and right of the top-left cell.</summary>
        Public Function CopyFromRecordset(Data As Object, Optional MaxRows As Object = Nothing, Optional MaxColumns As Object = Nothing) As Integer
            ' MaxRows and MaxColumns are ignored, whereas Excel stops after that many records or
            ' fields.
            Dim recordset = DirectCast(Data, ADODB.Recordset)
            Dim copied As Integer = 0
            Do While recordset.Position >= 0 AndAlso recordset.Position < recordset.Rows.Count
                Dim values = recordset.Rows(recordset.Position)
                For c = 0 To values.Length - 1
                    Sheet.GetCell(Row + copied, Column + c, True).Value = If(values(c) Is DBNull.Value, Nothing, values(c))
                Next
                copied += 1
                recordset.Position += 1
            Loop
            Return copied
        End Function

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim rows As Integer = If(RowSize Is Nothing, First.Row2 - First.Row1 + 1, CInt(RowSize))
            Dim columns As Integer = If(ColumnSize Is Nothing, First.Column2 - First.Column1 + 1, CInt(ColumnSize))
            Return New Range(Sheet, Row, Column, Row + Math.Max(rows, 1) - 1, Column + Math.Max(columns, 1) - 1)
        End Function

        Public ReadOnly Property Row As Integer
            Get
                Return First.Row1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return First.Column1
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New Area(a.Row1, 1, a.Row2, Worksheet.MAX_COLUMNS)))
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New Area(1, a.Column1, Worksheet.MAX_ROWS, a.Column2)))
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return Rows
            End Get
        End Property

        Public ReadOnly Property Font As New Font(Me)
        Public ReadOnly Property Interior As New Interior(Me)
        Public ReadOnly Property Borders As New Borders(Me)

        Public Function BorderAround(Optional LineStyle As Object = Nothing, Optional Weight As XlBorderWeight = XlBorderWeight.xlThin, Optional ColorIndex As XlColorIndex = XlColorIndex.xlColorIndexAutomatic, Optional Color As Object = Nothing) As Object
            ' The arguments are ignored and every cell gets its own border, which WriteTo draws
            ' round each cell, whereas Excel draws only the outline of the range.
            ApplyToCells(Sub(cell) cell.Border = True)
            Return Nothing
        End Function

        Public Property NumberFormat As Object
            Get
                ' A cell with no format gives Nothing here where Excel gives General, and mixed
                ' formats give the first cell's where Excel gives Null.
                Return FirstCell().NumberFormat
            End Get
            Set(value As Object)
                ApplyToCells(Sub(cell) cell.NumberFormat = If(value Is Nothing, Nothing, value.ToString))
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return FirstCell().HorizontalAlignment
            End Get
            Set(value As Object)
                ApplyToCells(Sub(cell) cell.HorizontalAlignment = value)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return FirstCell().VerticalAlignment
            End Get
            Set(value As Object)
                ApplyToCells(Sub(cell) cell.VerticalAlignment = value)
            End Set
        End Property

        Public Property Orientation As Object
            Get
                Return FirstCell().Orientation
            End Get
            Set(value As Object)
                ApplyToCells(Sub(cell) cell.Orientation = value)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return FirstCell().WrapText
            End Get
            Set(value As Object)
                ApplyToCells(Sub(cell) cell.WrapText = CBool(value))
            End Set
        End Property

        ''' <summary>The width of the first column, in characters.</summary>
        Public Property ColumnWidth As Object
            Get
                Dim width As Double = Worksheet.DEFAULT_COLUMN_WIDTH
                Sheet.ColumnWidths.TryGetValue(Column, width)
                Return width
            End Get
            Set(value As Object)
                For c = First.Column1 To First.Column2
                    Sheet.ColumnWidths(c) = CDbl(value)
                Next
            End Set
        End Property

        ''' <summary>The width of the first area, in points (a character is 7 pixels, with 5 pixels of padding, at 0.75 points a pixel).</summary>
        Public ReadOnly Property Width As Object
            Get
                Dim total As Double = 0
                For c = First.Column1 To First.Column2
                    total += (CDbl(New Range(Sheet, 1, c, 1, c).ColumnWidth) * 7 + 5) * 0.75
                Next
                Return total
            End Get
        End Property

        ''' <summary>Fits each column of the range to its longest value.</summary>
        Public Function AutoFit() As Object
            ' Widths come from the character count of each value's ToString plus one, and columns
            ' are fitted even when called on rows; Excel measures the text as shown in its font,
            ' and Rows.AutoFit sets heights.
            For Each entry In Sheet.Cells_.Where(Function(e) Areas.Any(Function(a) a.Contains(e.Key.Item1, e.Key.Item2))).GroupBy(Function(e) e.Key.Item2)
                Dim longest = entry.Max(Function(e) If(e.Value.Value Is Nothing, 0, e.Value.Value.ToString.Length))
                If longest > 0 Then Sheet.ColumnWidths(entry.Key) = longest + 1
            Next
            Return Nothing
        End Function

        ''' <summary>Inserts as many rows as the range is high, moving the cells below down.</summary>
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            Dim height As Integer = First.Row2 - First.Row1 + 1
            ' Shift is treated as down and only cells move; RowOutlineLevels keep their row
            ' numbers, whereas Excel moves row settings with the rows it pushes down.
            Dim moved = Sheet.Cells_.Where(Function(e) e.Key.Item1 >= First.Row1 AndAlso e.Key.Item2 >= First.Column1 AndAlso e.Key.Item2 <= First.Column2).ToList
            moved.ForEach(Sub(e) Sheet.Cells_.Remove(e.Key))
            moved.ForEach(Sub(e) Sheet.Cells_(Tuple.Create(e.Key.Item1 + height, e.Key.Item2)) = e.Value)
            Return True
        End Function

        Public Function ClearFormats() As Object
            For Each cell In GetCells(False)
                cell.ClearFormats()
            Next
            Return Nothing
        End Function

        ''' <summary>Puts the rows of the range one outline level deeper.</summary>
        Public Function Group(Optional Start As Object = Nothing, Optional [End] As Object = Nothing, Optional By As Object = Nothing, Optional Periods As Object = Nothing) As Object
            For Each a In Areas
                For r = a.Row1 To a.Row2
                    Dim level As Integer = 0
                    Sheet.RowOutlineLevels.TryGetValue(r, level)
                    Sheet.RowOutlineLevels(r) = level + 1
                Next
            Next
            Return Nothing
        End Function

        Public Function [Select]() As Object
            ' Only the top-left cell is kept, and the sheet is made active first, whereas Excel
            ' selects the whole range and fails when the sheet is not active.
            Sheet.Selection = Tuple.Create(Row, Column)
            Sheet.Application.ActiveSheet = Sheet
            Return Nothing
        End Function

        ''' <summary>A colour given as a System.Drawing.Color or as Excel's BGR number.</summary>
        Friend Shared Function ToColor(value As Object) As Color
            If TypeOf value Is Color Then Return DirectCast(value, Color)
            Dim bgr As Integer = CInt(value)
            Return Color.FromArgb(bgr And &HFF, (bgr >> 8) And &HFF, (bgr >> 16) And &HFF)
        End Function
    End Class

    Public Class Font
        Private ReadOnly m_Range As Range
        Friend Sub New(range As Range)
            m_Range = range
        End Sub

        Public Property Color As Object
            Get
                Return m_Range.FirstCell().FontColor
            End Get
            Set(value As Object)
                m_Range.ApplyToCells(Sub(cell) cell.FontColor = Range.ToColor(value))
            End Set
        End Property

        Public Property Bold As Object
            Get
                Return m_Range.FirstCell().Bold
            End Get
            Set(value As Object)
                m_Range.ApplyToCells(Sub(cell) cell.Bold = CBool(value))
            End Set
        End Property

        Public Property Strikethrough As Object
            Get
                Return m_Range.FirstCell().Strikethrough
            End Get
            Set(value As Object)
                m_Range.ApplyToCells(Sub(cell) cell.Strikethrough = CBool(value))
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly m_Range As Range
        Friend Sub New(range As Range)
            m_Range = range
        End Sub

        Public Property Color As Object
            Get
                Return m_Range.FirstCell().InteriorColor
            End Get
            Set(value As Object)
                m_Range.ApplyToCells(Sub(cell) cell.InteriorColor = Range.ToColor(value))
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return m_Range.FirstCell().InteriorColorIndex
            End Get
            Set(value As Object)
                m_Range.ApplyToCells(Sub(cell) cell.InteriorColorIndex = CInt(value))
            End Set
        End Property
    End Class

    Public Class Borders
        Private ReadOnly m_Range As Range
        Friend Sub New(range As Range)
            m_Range = range
        End Sub

        ''' <summary>Any line style borders every cell of the range.</summary>
        Public Property LineStyle As Object
            Get
                Return If(m_Range.FirstCell().Border, XlLineStyle.xlContinuous, CObj(Nothing))
            End Get
            Set(value As Object)
                m_Range.ApplyToCells(Sub(cell) cell.Border = value IsNot Nothing)
            End Set
        End Property

        Public Property Color As Object
            Get
                Return m_Range.FirstCell().BorderColor
            End Get
            Set(value As Object)
                m_Range.ApplyToCells(Sub(cell) cell.BorderColor = Range.ToColor(value))
            End Set
        End Property
    End Class

End Namespace
