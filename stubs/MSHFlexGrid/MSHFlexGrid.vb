' Stand-in for the MSHFlexGrid ActiveX grid control: a WinForms control that holds and draws the cells.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace MSHierarchicalFlexGridLib

    Public Enum AlignmentSettings
        flexAlignLeftCenter = 1
        flexAlignRightCenter = 7
    End Enum

    ''' <summary>
    ''' The grid. Sizes are in twips (15 to a pixel); alignments are the control's numbers (0-8 from
    ''' left-top to right-bottom, 9 general: numbers right, text left). An invalid row or column
    ''' raises an error, as in the control.
    ''' </summary>
    Public Class MSHFlexGrid
        Inherits ScrollableControl

        Private Const TwipsPerPixel As Integer = 15

        Private Class Cell
            Public Text As String = ""
            Public BackColor As Color = Color.Empty
            Public Bold, Italic As Boolean
            Public Alignment As Integer = -1
        End Class

        Private Class GridColumn
            Public Width As Integer = 960
            Public Alignment As Integer = 9
            Public AlignmentFixed As Integer = 9
            Public Data As Integer
            Public HeaderCaption As String = ""
        End Class

        Private Class GridRow
            Public Height As Integer = 240
            Public Cells As New List(Of Cell)
        End Class

        Private ReadOnly mRows As New List(Of GridRow)
        Private ReadOnly mCols As New List(Of GridColumn)
        Private mRow, mCol, mFixedRows, mFixedCols As Integer

        ''' <summary>
        ''' Only stored here, so cells are never drawn merged; the control, with MergeCells set,
        ''' merges adjacent cells of equal text in rows or columns that MergeRow or MergeCol allows.
        ''' </summary>
        Public Property MergeCells As Integer

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            AutoScroll = True
            BackColor = SystemColors.AppWorkspace
            Rows = 2 : Cols = 2 : FixedRows = 1 : FixedCols = 1 : Row = 1 : Col = 1
        End Sub

        Private Shared Sub CheckIndex(ByVal index As Integer, ByVal count As Integer)
            If index < 0 OrElse index >= count Then Throw New ArgumentOutOfRangeException("index", index, "Invalid row or column")
        End Sub

        Private ReadOnly Property CurrentCell As Cell
            Get
                Return mRows(mRow).Cells(mCol)
            End Get
        End Property

        Private Sub Relayout()
            Dim w As Integer = 0, h As Integer = 0
            For Each c As GridColumn In mCols : w += c.Width \ TwipsPerPixel : Next
            For Each r As GridRow In mRows : h += r.Height \ TwipsPerPixel : Next
            AutoScrollMinSize = New Size(w, h)
            Invalidate()
        End Sub

        Public Property Rows As Integer
            Get
                Return mRows.Count
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException("Rows")
                If value < mRows.Count Then mRows.RemoveRange(value, mRows.Count - value)
                While mRows.Count < value
                    Dim r As New GridRow
                    For i As Integer = 1 To mCols.Count : r.Cells.Add(New Cell) : Next
                    mRows.Add(r)
                End While
                mFixedRows = Math.Min(mFixedRows, value)
                mRow = Math.Max(0, Math.Min(mRow, value - 1))
                Relayout()
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return mCols.Count
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException("Cols")
                If value < mCols.Count Then
                    mCols.RemoveRange(value, mCols.Count - value)
                    For Each r As GridRow In mRows : r.Cells.RemoveRange(value, r.Cells.Count - value) : Next
                End If
                While mCols.Count < value
                    mCols.Add(New GridColumn)
                    For Each r As GridRow In mRows : r.Cells.Add(New Cell) : Next
                End While
                mFixedCols = Math.Min(mFixedCols, value)
                mCol = Math.Max(0, Math.Min(mCol, value - 1))
                Relayout()
            End Set
        End Property

        Public Property FixedRows As Integer
            Get
                Return mFixedRows
            End Get
            Set(ByVal value As Integer)
                If value <> 0 Then CheckIndex(value, mRows.Count)
                mFixedRows = value
                Invalidate()
            End Set
        End Property

        Public Property FixedCols As Integer
            Get
                Return mFixedCols
            End Get
            Set(ByVal value As Integer)
                If value <> 0 Then CheckIndex(value, mCols.Count)
                mFixedCols = value
                Invalidate()
            End Set
        End Property

        Public Property Row As Integer
            Get
                Return mRow
            End Get
            Set(ByVal value As Integer)
                CheckIndex(value, mRows.Count)
                ' Setting Row or Col here neither repaints nor marks the current cell, whereas the
                ' control draws a focus rectangle on it by default.
                mRow = value
            End Set
        End Property

        Public Property Col As Integer
            Get
                Return mCol
            End Get
            Set(ByVal value As Integer)
                CheckIndex(value, mCols.Count)
                mCol = value
            End Set
        End Property

        ''' <summary>The text of the current cell (Row, Col).</summary>
        Public Shadows Property Text As String
            Get
                Return CurrentCell.Text
            End Get
            Set(ByVal value As String)
                CurrentCell.Text = value
                Invalidate()
            End Set
        End Property

        Public Property CellBackColor As Color
            Get
                Return CurrentCell.BackColor
            End Get
            Set(ByVal value As Color)
                CurrentCell.BackColor = value
                Invalidate()
            End Set
        End Property

        Public Property CellFontBold As Boolean
            Get
                Return CurrentCell.Bold
            End Get
            Set(ByVal value As Boolean)
                CurrentCell.Bold = value
                Invalidate()
            End Set
        End Property

        Public Property CellFontItalic As Boolean
            Get
                Return CurrentCell.Italic
            End Get
            Set(ByVal value As Boolean)
                CurrentCell.Italic = value
                Invalidate()
            End Set
        End Property

        Public Property CellAlignment As Integer
            Get
                Return CurrentCell.Alignment
            End Get
            Set(ByVal value As Integer)
                CurrentCell.Alignment = value
                Invalidate()
            End Set
        End Property

        ' TextMatrix is written as its two accessors here, so that code typed as MSHFlexGrid can call
        ' them; AxMSHFlexGrid adds the property form.
        Public Function get_TextMatrix(ByVal Row As Integer, ByVal Col As Integer) As String
            Return mRows(Row).Cells(Col).Text
        End Function

        Public Sub set_TextMatrix(ByVal Row As Integer, ByVal Col As Integer, ByVal Value As String)
            mRows(Row).Cells(Col).Text = Value
            Invalidate()
        End Sub

        Public Property ColWidth(ByVal Index As Integer) As Integer
            Get
                Return mCols(Index).Width
            End Get
            Set(ByVal value As Integer)
                ' An index of -1 fails here with an out-of-range error, whereas in the control
                ' ColWidth(-1) sets the width of every column at once.
                mCols(Index).Width = value
                Relayout()
            End Set
        End Property

        Public Property RowHeight(ByVal Index As Integer) As Integer
            Get
                Return mRows(Index).Height
            End Get
            Set(ByVal value As Integer)
                ' As with ColWidth, an index of -1 throws here rather than setting the height of
                ' every row, as the control does.
                mRows(Index).Height = value
                Relayout()
            End Set
        End Property

        Public Property ColAlignment(ByVal Index As Integer) As Integer
            Get
                Return mCols(Index).Alignment
            End Get
            Set(ByVal value As Integer)
                mCols(Index).Alignment = value
                Invalidate()
            End Set
        End Property

        Public Property ColAlignmentFixed(ByVal Index As Integer) As Integer
            Get
                Return mCols(Index).AlignmentFixed
            End Get
            Set(ByVal value As Integer)
                mCols(Index).AlignmentFixed = value
                Invalidate()
            End Set
        End Property

        Public Property ColData(ByVal Index As Integer) As Integer
            Get
                Return mCols(Index).Data
            End Get
            Set(ByVal value As Integer)
                mCols(Index).Data = value
            End Set
        End Property

        ''' <summary>
        ''' BandNumber is ignored, so all bands share one caption per column, whereas the control
        ''' keeps captions separately for each band of a hierarchical recordset.
        ''' </summary>
        Public Property ColHeaderCaption(ByVal BandNumber As Integer, ByVal Index As Integer) As String
            Get
                Return mCols(Index).HeaderCaption
            End Get
            Set(ByVal value As String)
                mCols(Index).HeaderCaption = value
            End Set
        End Property

        ''' <summary>Moves column Index, with its cells, to position value.</summary>
        Public WriteOnly Property ColPosition(ByVal Index As Integer) As Integer
            Set(ByVal value As Integer)
                CheckIndex(Index, mCols.Count) : CheckIndex(value, mCols.Count)
                Dim c As GridColumn = mCols(Index)
                mCols.RemoveAt(Index) : mCols.Insert(value, c)
                For Each r As GridRow In mRows
                    Dim x As Cell = r.Cells(Index)
                    r.Cells.RemoveAt(Index) : r.Cells.Insert(value, x)
                Next
                Relayout()
            End Set
        End Property

        ''' <summary>Moves row Index, with its cells, to position value.</summary>
        Public WriteOnly Property RowPosition(ByVal Index As Integer) As Integer
            Set(ByVal value As Integer)
                CheckIndex(Index, mRows.Count) : CheckIndex(value, mRows.Count)
                Dim r As GridRow = mRows(Index)
                mRows.RemoveAt(Index) : mRows.Insert(value, r)
                Invalidate()
            End Set
        End Property

        ''' <summary>Empties the text and formatting of every cell; Rows and Cols stay.</summary>
        Public Sub Clear()
            For Each r As GridRow In mRows
                For i As Integer = 0 To r.Cells.Count - 1 : r.Cells(i) = New Cell : Next
            Next
            Invalidate()
        End Sub

        ' Yields each cell that shows in the window with its rectangle and its layer: 0 scrolls,
        ' 1 is in a fixed row or a fixed column, 2 in both; higher layers are drawn over lower ones.
        Private Iterator Function VisibleCells() As IEnumerable(Of Tuple(Of Integer, Integer, Rectangle, Integer))
            ' Scrolling goes by pixels through AutoScroll, so a row or column can show cut off at
            ' the edge, whereas the control scrolls by whole rows and columns.
            Dim sx As Integer = -AutoScrollPosition.X, sy As Integer = -AutoScrollPosition.Y
            Dim y As Integer = 0
            For r As Integer = 0 To mRows.Count - 1
                Dim h As Integer = mRows(r).Height \ TwipsPerPixel
                Dim top As Integer = If(r < mFixedRows, y, y - sy)
                If top < ClientSize.Height AndAlso top + h > 0 Then
                    Dim x As Integer = 0
                    For c As Integer = 0 To mCols.Count - 1
                        Dim w As Integer = mCols(c).Width \ TwipsPerPixel
                        Dim left As Integer = If(c < mFixedCols, x, x - sx)
                        If left < ClientSize.Width AndAlso left + w > 0 Then
                            Yield Tuple.Create(r, c, New Rectangle(left, top, w, h), If(r < mFixedRows, 1, 0) + If(c < mFixedCols, 1, 0))
                        End If
                        x += w
                    Next
                End If
                y += h
            Next
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            For layer As Integer = 0 To 2
                For Each v As Tuple(Of Integer, Integer, Rectangle, Integer) In VisibleCells()
                    If v.Item4 = layer Then DrawCell(g, v.Item1, v.Item2, v.Item3, layer > 0)
                Next
            Next
        End Sub

        Private Sub DrawCell(ByVal g As Graphics, ByVal r As Integer, ByVal c As Integer, ByVal rect As Rectangle, ByVal isFixed As Boolean)
            Dim cell As Cell = mRows(r).Cells(c)
            Dim back As Color = If(Not cell.BackColor.IsEmpty, cell.BackColor, If(isFixed, SystemColors.Control, SystemColors.Window))
            Using b As New SolidBrush(back)
                g.FillRectangle(b, rect)
            End Using
            g.DrawRectangle(If(isFixed, SystemPens.ControlDark, SystemPens.ControlLight), rect.X - 1, rect.Y - 1, rect.Width, rect.Height)
            If cell.Text = "" Then Return
            Dim a As Integer = If(cell.Alignment >= 0, cell.Alignment, If(r < mFixedRows, mCols(c).AlignmentFixed, mCols(c).Alignment))
            If a < 0 OrElse a > 8 Then a = If(IsNumeric(cell.Text), 7, 1)
            Dim style As FontStyle = If(cell.Bold, FontStyle.Bold, FontStyle.Regular) Or If(cell.Italic, FontStyle.Italic, FontStyle.Regular)
            Using f As New Font(Font, style), fmt As New StringFormat(StringFormatFlags.NoWrap)
                fmt.Alignment = CType(a \ 3, StringAlignment)
                fmt.LineAlignment = CType(a Mod 3, StringAlignment)
                Dim textRect As New RectangleF(rect.X + 2, rect.Y, rect.Width - 4, rect.Height)
                g.DrawString(cell.Text, f, SystemBrushes.WindowText, textRect, fmt)
            End Using
        End Sub

        Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
            MyBase.OnScroll(se)
            Invalidate()
        End Sub

        ' A click on a cell that scrolls makes it the current cell; Control raises Click afterwards.
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            Focus()
            For Each v As Tuple(Of Integer, Integer, Rectangle, Integer) In VisibleCells()
                If v.Item4 = 0 AndAlso v.Item3.Contains(e.Location) Then
                    mRow = v.Item1 : mCol = v.Item2
                End If
            Next
            MyBase.OnMouseDown(e)
        End Sub

    End Class

End Namespace

Namespace AxMSHierarchicalFlexGridLib

    ''' <summary>
    ''' The grid as a form holds it. Adds TextMatrix(r, c) and the get_/set_ forms of the other
    ''' properties, so typed and late-bound code reach the same cells in both forms.
    ''' </summary>
    Public Class AxMSHFlexGrid
        Inherits MSHierarchicalFlexGridLib.MSHFlexGrid

        Public Shadows Property TextMatrix(ByVal Row As Integer, ByVal Col As Integer) As String
            Get
                Return MyBase.get_TextMatrix(Row, Col)
            End Get
            Set(ByVal value As String)
                MyBase.set_TextMatrix(Row, Col, value)
            End Set
        End Property

        Public Shadows Function get_Cols() As Integer
            Return Cols
        End Function

        Public Shadows Sub set_Cols(ByVal value As Integer)
            Cols = value
        End Sub

        Public Shadows Sub set_ColWidth(ByVal Index As Integer, ByVal value As Integer)
            ColWidth(Index) = value
        End Sub

        Public Shadows Sub set_RowHeight(ByVal Index As Integer, ByVal value As Integer)
            RowHeight(Index) = value
        End Sub

        Public Shadows Sub set_ColAlignment(ByVal Index As Integer, ByVal value As Integer)
            ColAlignment(Index) = value
        End Sub

        Public Shadows Sub set_ColAlignmentFixed(ByVal Index As Integer, ByVal value As Integer)
            ColAlignmentFixed(Index) = value
        End Sub

        Public Shadows Function get_ColData(ByVal Index As Integer) As Integer
            Return ColData(Index)
        End Function

        Public Shadows Sub set_ColData(ByVal Index As Integer, ByVal value As Integer)
            ColData(Index) = value
        End Sub

        Public Shadows Function get_ColHeaderCaption(ByVal BandNumber As Integer, ByVal Index As Integer) As String
            Return ColHeaderCaption(BandNumber, Index)
        End Function

        Public Shadows Sub set_ColHeaderCaption(ByVal BandNumber As Integer, ByVal Index As Integer, ByVal value As String)
            ColHeaderCaption(BandNumber, Index) = value
        End Sub

        Public Shadows Sub set_ColPosition(ByVal Index As Integer, ByVal value As Integer)
            ColPosition(Index) = value
        End Sub

        Public Shadows Sub set_RowPosition(ByVal Index As Integer, ByVal value As Integer)
            RowPosition(Index) = value
        End Sub

    End Class

End Namespace
