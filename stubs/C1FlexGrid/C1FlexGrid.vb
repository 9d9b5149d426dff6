' Stand-in for ComponentOne FlexGrid (C1.Win.C1FlexGrid), written from this library's callers.
' The grid control: keeps cells, styles, checkboxes, node levels and user data, paints the visible
' part, and takes the mouse (select, toggle a checkbox, double click, scroll).
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace C1.Win.C1FlexGrid

    Public Class C1FlexGrid
        Inherits Control
        Implements ISupportInitialize
        Private Const CheckSize As Integer = 13
        Private Const NodeIndent As Integer = 12
        Private ReadOnly mVScroll As New VScrollBar
        Private mRow As Integer = -1, mCol As Integer = -1, mMouseCol As Integer = -1
        Private mScrollY As Integer, mScrolling As Boolean
        Private mUpdating As Integer, mInLayout As Boolean
        Private mArea As Rectangle, mFixBottom As Integer
        Private mYs() As Integer, mXs() As Integer, mWs() As Integer   ' see Arrange

        Public Event AfterEdit As RowColEventHandler
        Public Event AfterRowColChange As RangeEventHandler
        Public Event RowColChange As EventHandler
        Public Sub New()
            Rows = New RowCollection(Me)
            Cols = New ColumnCollection(Me)
            Styles = New CellStyleCollection(Me)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            TabStop = True
            mVScroll.Visible = False
            AddHandler mVScroll.ValueChanged, AddressOf ScrollMoved
            Controls.Add(mVScroll)
            AddHandler GotFocus, Sub() Invalidate()     ' the highlight may depend on focus
            AddHandler LostFocus, Sub() Invalidate()
            Cols.Count = 1
            Rows.Count = 1
        End Sub

        Public ReadOnly Property Rows As RowCollection
        Public ReadOnly Property Cols As ColumnCollection
        Public ReadOnly Property Styles As CellStyleCollection
        Public ReadOnly Property Tree As New GridTree
        ''' <summary>The row under the mouse at its last press; -1 for none.</summary>
        Public ReadOnly Property MouseRow As Integer = -1
        ''' <summary>When set, a click on a checkbox cell toggles the checkbox.</summary>
        Public Property AllowEditing As Boolean = True
        ''' <summary>Free lets text run on over empty cells in rows that have AllowMerging.</summary>
        Public Property AllowMerging As AllowMergingEnum = AllowMergingEnum.None
        ''' <summary>Kept only; nothing is resized with the mouse.</summary>
        Public Property AllowResizing As AllowResizingEnum = AllowResizingEnum.Columns
        ''' <summary>Kept only; the stand-in does not sort.</summary>
        Public Property AllowSorting As AllowSortingEnum = AllowSortingEnum.Free
        ''' <summary>Widens the last visible column to the right edge.</summary>
        Public Property ExtendLastCol As Boolean
        Public Property FocusRect As FocusRectEnum = FocusRectEnum.Light
        ''' <summary>When the current row or cell is drawn highlighted.</summary>
        Public Property HighLight As HighLightEnum = HighLightEnum.Always
        ''' <summary>Row highlights the whole current row; otherwise the current cell.</summary>
        Public Property SelectionMode As SelectionModeEnum = SelectionModeEnum.Default
        ''' <summary>Only Vertical counts: the stand-in scrolls up and down, not sideways.</summary>
        Public Property ScrollBars As ScrollBars = ScrollBars.Both
        Public Property BorderStyle As Util.BaseControls.BorderStyleEnum = Util.BaseControls.BorderStyleEnum.Fixed3D
        ''' <summary>Kept as given; the stand-in reads no styles from it.</summary>
        Public Property StyleInfo As String = ""
        ''' <summary>The nodes of all rows that have IsNode set, top to bottom.</summary>
        Public ReadOnly Property Nodes() As Node()
            Get
                Return Rows.List.FindAll(Function(r) r.IsNode).ConvertAll(Function(r) r.Node).ToArray()
            End Get
        End Property
        ''' <summary>Current row; -1 for none. Setting it raises RowColChange and AfterRowColChange; out-of-range values are ignored.</summary>
        Public Property Row() As Integer
            Get
                Return mRow
            End Get
            Set(ByVal value As Integer)
                SetCursor(value, mCol)
            End Set
        End Property
        Public Property Col() As Integer
            Get
                Return mCol
            End Get
            Set(ByVal value As Integer)
                SetCursor(mRow, value)
            End Set
        End Property
        ''' <summary>"count,fixed,_,_,_,defaultWidth,Columns:..." sets the column count, fixed columns and default width.</summary>
        Public WriteOnly Property ColumnInfo() As String
            Set(ByVal value As String)
                Dim parts() As String = Split(If(value, ""), ",")
                If UBound(parts) >= 5 AndAlso IsNumeric(parts(5)) Then Cols.DefaultSize = CInt(parts(5))
                If UBound(parts) >= 0 AndAlso IsNumeric(parts(0)) Then Cols.Count = CInt(parts(0))
                If UBound(parts) >= 1 AndAlso IsNumeric(parts(1)) Then Cols.Fixed = CInt(parts(1))
            End Set
        End Property
        ''' <summary>Always Nothing: the stand-in has no cell editor.</summary>
        Public ReadOnly Property Editor As Control

        Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                Dim cd As CellData = Cell(row, col, False)
                Return If(cd Is Nothing, Nothing, cd.Value)
            End Get
            Set(ByVal value As Object)
                Cell(row, col, True).Value = value
                Changed()
            End Set
        End Property
        ' The data of cell (row, col); Nothing when it holds nothing yet and create is False.
        Friend Function Cell(ByVal row As Integer, ByVal col As Integer, ByVal create As Boolean) As CellData
            If row < 0 OrElse row >= Rows.Count Then Throw New ArgumentOutOfRangeException("row")
            If col < 0 OrElse col >= Cols.Count Then Throw New ArgumentOutOfRangeException("col")
            Dim cells As Dictionary(Of Column, CellData) = Rows(row).Cells
            Dim cd As CellData = Nothing
            If Not cells.TryGetValue(Cols(col), cd) AndAlso create Then
                cd = New CellData
                cells(Cols(col)) = cd
            End If
            Return cd
        End Function
        Public Function GetCellRange(ByVal row As Integer, ByVal col As Integer) As CellRange
            Return GetCellRange(row, col, row, col)
        End Function
        Public Function GetCellRange(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As CellRange
            Cell(r1, c1, False) : Cell(r2, c2, False)   ' checks the bounds
            Return New CellRange(Me, r1, c1, r2, c2)
        End Function
        Public Function GetCellCheck(ByVal row As Integer, ByVal col As Integer) As CheckEnum
            Dim cd As CellData = Cell(row, col, False)
            Return If(cd Is Nothing, CheckEnum.None, cd.Check)
        End Function
        Public Sub SetCellImage(ByVal row As Integer, ByVal col As Integer, ByVal newImage As Image)
            Cell(row, col, True).Image = newImage
            Changed()
        End Sub
        ' The style a cell is drawn with: its own attributes over the column's alignment over Normal
        ' (or Fixed for header cells).
        Friend Function DisplayStyle(ByVal row As Integer, ByVal col As Integer) As CellStyle
            Dim isFixed As Boolean = row < Rows.Fixed OrElse col < Cols.Fixed
            Dim st As New CellStyle(Me, If(isFixed, Styles.Fixed, Styles.Normal))
            Dim c As Column = Cols(col)
            st.SetRaw("TextAlign", If(row < Rows.Fixed, c.TextAlignFixed, c.TextAlign))
            Dim cd As CellData = Cell(row, col, False)
            If cd IsNot Nothing AndAlso cd.Style IsNot Nothing Then cd.Style.CopyTo(st)
            Return st
        End Function
        ''' <summary>First row from rowStart (fixed rows too) whose text in col equals strFind (fullMatch) or starts with it; -1 if none.</summary>
        Public Function FindRow(ByVal strFind As String, ByVal rowStart As Integer, ByVal col As Integer,
                                ByVal caseSensitive As Boolean, ByVal fullMatch As Boolean, ByVal wrap As Boolean) As Integer
            Dim cmp As StringComparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            strFind = If(strFind, "")
            If rowStart < 0 Then rowStart = 0
            Dim n As Integer = Rows.Count
            For k As Integer = 0 To n - 1
                Dim r As Integer = rowStart + k
                If r >= n Then
                    If Not wrap Then Exit For
                    r -= n
                End If
                Dim s As String = CStr(If(Item(r, col), ""))
                If If(fullMatch, String.Equals(s, strFind, cmp), s.StartsWith(strFind, cmp)) Then Return r
            Next
            Return -1
        End Function
        ''' <summary>Inserts a row at index (Tab separates the cells of item) and returns it.</summary>
        Public Function AddItem(ByVal item As String, ByVal index As Integer) As Row
            Dim r As New Row(Rows)
            Rows.List.Insert(index, r)
            Dim parts() As String = Split(If(item, ""), vbTab)
            For c As Integer = 0 To Math.Min(UBound(parts), Cols.Count - 1)
                If parts(c) <> "" Then Me.Item(index, c) = parts(c)
            Next
            RowsChanged()
            Return r
        End Function
        Public Sub RemoveItem(ByVal index As Integer)
            Rows.List.RemoveAt(index)
            RowsChanged()
        End Sub

        Public Sub BeginUpdate()
            mUpdating += 1
        End Sub
        Public Sub EndUpdate()
            If mUpdating > 0 Then mUpdating -= 1
            If mUpdating = 0 Then Changed()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub
        ''' <summary>Always fails: the stand-in has no cell editor.</summary>
        Public Function StartEditing() As Boolean
            Throw New NotSupportedException("The FlexGrid stand-in has no cell editor.")
        End Function
        Friend Sub Changed()
            If mUpdating = 0 Then Invalidate()
        End Sub
        Friend Sub RowsChanged()
            If mRow >= Rows.Count Then mRow = Rows.Count - 1
            Changed()
        End Sub
        Friend Sub ColsChanged()
            If mCol >= Cols.Count Then mCol = Cols.Count - 1
            Changed()
        End Sub
        Public Sub AutoSizeCol(ByVal col As Integer)
            AutoSizeCols(col, col, 0)
        End Sub
        ''' <summary>Sets columns col1 to col2 to their widest cell plus extraSpace pixels.</summary>
        Public Sub AutoSizeCols(ByVal col1 As Integer, ByVal col2 As Integer, ByVal extraSpace As Integer)
            Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
                For c As Integer = Math.Min(col1, col2) To Math.Max(col1, col2)
                    Dim w As Integer = 0
                    For r As Integer = 0 To Rows.Count - 1
                        Dim cd As CellData = Cell(r, c, False)
                        Dim cw As Integer = 6 + Indent(r, c)
                        If cd IsNot Nothing Then
                            Dim s As String = CStr(If(cd.Value, ""))
                            If s <> "" Then cw += CInt(Math.Ceiling(g.MeasureString(s, DisplayStyle(r, c).Font).Width))
                            If cd.Image IsNot Nothing Then cw += cd.Image.Width + 2
                            If HasCheck(cd.Check) Then cw += CheckSize + 4
                        End If
                        w = Math.Max(w, cw)
                    Next
                    Cols(c).Width = w + extraSpace
                Next
            End Using
        End Sub

        ''' <summary>Scrolls so that row is in view (the grid scrolls only up and down).</summary>
        Public Sub ShowCell(ByVal row As Integer, ByVal col As Integer)
            Arrange()
            If row < Rows.Fixed OrElse row >= Rows.Count OrElse mYs(row) = Integer.MinValue Then Return
            If mYs(row) < mFixBottom Then
                SetScroll(mScrollY - (mFixBottom - mYs(row)))
            ElseIf mYs(row) + Rows(row).Height > mArea.Bottom Then
                SetScroll(mScrollY + (mYs(row) + Rows(row).Height - mArea.Bottom))
            End If
        End Sub
        Private Function EdgeWidth() As Integer
            Select Case BorderStyle
                Case Util.BaseControls.BorderStyleEnum.None : Return 0
                Case Util.BaseControls.BorderStyleEnum.Fixed3D : Return 2
                Case Else : Return 1
            End Select
        End Function
        ' Lays the grid out: shows the vertical scroll bar when the rows need it, keeps the scroll
        ' position in range, and records the area for cells, the bottom of the header rows, the top
        ' of every row (Integer.MinValue when hidden) and the left and width of every column (width
        ' 0 when hidden) in client pixels, with ExtendLastCol applied.
        Private Sub Arrange()
            If mInLayout Then Return
            mInLayout = True
            Try
                Dim fixH As Integer = 0, scrH As Integer = 0
                For r As Integer = 0 To Rows.Count - 1
                    If Not Rows(r).Visible Then Continue For
                    If r < Rows.Fixed Then fixH += Rows(r).Height Else scrH += Rows(r).Height
                Next
                Dim e As Integer = EdgeWidth(), viewH As Integer = Math.Max(0, ClientSize.Height - 2 * e)
                mScrolling = (ScrollBars And ScrollBars.Vertical) <> 0 AndAlso fixH + scrH > viewH
                mVScroll.Visible = mScrolling
                If mScrolling Then
                    mVScroll.SetBounds(ClientSize.Width - e - mVScroll.Width, e, mVScroll.Width, viewH)
                    mVScroll.Maximum = Math.Max(0, scrH - 1)
                    mVScroll.LargeChange = Math.Max(1, viewH - fixH)
                    mVScroll.SmallChange = Math.Max(1, Rows.DefaultSize)
                End If
                SetScroll(mVScroll.Value)
                mScrollY = mVScroll.Value
                mArea = New Rectangle(e, e, Math.Max(0, ClientSize.Width - 2 * e - If(mScrolling, mVScroll.Width, 0)), viewH)
                mFixBottom = Math.Min(mArea.Top + fixH, mArea.Bottom)
                ReDim mYs(Rows.Count), mXs(Cols.Count), mWs(Cols.Count)
                Dim y As Integer = mArea.Top
                For r As Integer = 0 To Rows.Count - 1
                    If r = Rows.Fixed Then y -= mScrollY
                    mYs(r) = If(Rows(r).Visible, y, Integer.MinValue)
                    If Rows(r).Visible Then y += Rows(r).Height
                Next
                Dim x As Integer = mArea.Left, last As Integer = -1
                For c As Integer = 0 To Cols.Count - 1
                    mXs(c) = x
                    mWs(c) = If(Cols(c).Visible, Math.Max(0, Cols(c).Width), 0)
                    x += mWs(c)
                    If mWs(c) > 0 Then last = c
                Next
                If ExtendLastCol AndAlso last >= 0 AndAlso x < mArea.Right Then mWs(last) += mArea.Right - x
            Finally
                mInLayout = False
            End Try
        End Sub
        ' Moves the scroll bar to value, kept in range (0 while there is no scroll bar).
        Private Sub SetScroll(ByVal value As Integer)
            Dim maxValue As Integer = If(mScrolling, Math.Max(0, mVScroll.Maximum - mVScroll.LargeChange + 1), 0)
            mVScroll.Value = Math.Max(0, Math.Min(maxValue, value))
        End Sub
        Private Sub ScrollMoved(ByVal sender As Object, ByVal e As EventArgs)
            If mInLayout Then Return
            mScrollY = mVScroll.Value
            Invalidate()
        End Sub

        ' Moves the current cell and raises RowColChange and AfterRowColChange when it changes.
        ' A row without a column gets the first scrollable column.
        Private Sub SetCursor(ByVal row As Integer, ByVal col As Integer)
            If row < -1 OrElse row >= Rows.Count OrElse col < -1 OrElse col >= Cols.Count Then Return
            If row >= Rows.Fixed AndAlso col < 0 AndAlso Cols.Count > Cols.Fixed Then col = Cols.Fixed
            If row = mRow AndAlso col = mCol Then Return
            Dim oldRange As New CellRange(Me, mRow, mCol, mRow, mCol)
            mRow = row : mCol = col
            Changed()
            RaiseEvent RowColChange(Me, EventArgs.Empty)
            RaiseEvent AfterRowColChange(Me, New RangeEventArgs(oldRange, New CellRange(Me, row, col, row, col)))
        End Sub
        ' The cell at client point (x, y); -1 where there is none. Header rows cover the rows
        ' scrolled under them.
        Private Sub HitTest(ByVal x As Integer, ByVal y As Integer, ByRef row As Integer, ByRef col As Integer)
            Arrange()
            row = -1 : col = -1
            If Not mArea.Contains(x, y) Then Return
            Dim fr As Integer = Math.Min(Rows.Fixed, Rows.Count), inHeader As Boolean = y < mFixBottom
            For r As Integer = If(inHeader, 0, fr) To If(inHeader, fr, Rows.Count) - 1
                If mYs(r) <> Integer.MinValue AndAlso y >= mYs(r) AndAlso y < mYs(r) + Rows(r).Height Then row = r : Exit For
            Next
            For c As Integer = 0 To Cols.Count - 1
                If mWs(c) > 0 AndAlso x >= mXs(c) AndAlso x < mXs(c) + mWs(c) Then col = c : Exit For
            Next
        End Sub
        ' A left press on a data row selects the cell; with AllowEditing it then toggles the cell's
        ' checkbox and raises AfterEdit.
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If Not Focused Then Focus()
            HitTest(e.X, e.Y, _MouseRow, mMouseCol)
            If e.Button = MouseButtons.Left AndAlso _MouseRow >= Rows.Fixed AndAlso mMouseCol >= 0 Then
                Dim r As Integer = _MouseRow, c As Integer = mMouseCol
                If c < Cols.Fixed Then c = If(mCol >= Cols.Fixed, mCol, -1)
                SetCursor(r, c)
                If AllowEditing AndAlso c = mMouseCol AndAlso HasCheck(GetCellCheck(r, c)) Then
                    Dim cd As CellData = Cell(r, c, True)
                    cd.Check = If(cd.Check = CheckEnum.Checked, CheckEnum.Unchecked, CheckEnum.Checked)
                    Changed()
                    RaiseEvent AfterEdit(Me, New RowColEventArgs(r, c))
                End If
            End If
            MyBase.OnMouseDown(e)
        End Sub
        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            Arrange()
            SetScroll(mScrollY - Math.Sign(e.Delta) * 3 * Rows.DefaultSize)
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Arrange()
            g.Clear(SystemColors.Control)
            Using b As New SolidBrush(SystemColors.AppWorkspace)
                g.FillRectangle(b, mArea)
            End Using
            Dim fr As Integer = Math.Min(Rows.Fixed, Rows.Count)
            ' Scrolling rows first, then the header rows over them.
            DrawBlock(g, fr, Rows.Count - 1, Rectangle.FromLTRB(mArea.Left, mFixBottom, mArea.Right, mArea.Bottom))
            DrawBlock(g, 0, fr - 1, Rectangle.FromLTRB(mArea.Left, mArea.Top, mArea.Right, mFixBottom))
            Select Case BorderStyle
                Case Util.BaseControls.BorderStyleEnum.Fixed3D
                    ControlPaint.DrawBorder3D(g, ClientRectangle, Border3DStyle.Sunken)
                Case Util.BaseControls.BorderStyleEnum.FixedSingle
                    g.DrawRectangle(SystemPens.WindowFrame, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
            End Select
            MyBase.OnPaint(e)
        End Sub
        ' Paints rows r0..r1 inside clip. In a row with AllowMerging, a cell's text runs on over the
        ' empty cells to its right.
        Private Sub DrawBlock(ByVal g As Graphics, ByVal r0 As Integer, ByVal r1 As Integer, ByVal clip As Rectangle)
            If clip.Width <= 0 OrElse clip.Height <= 0 OrElse r1 < r0 Then Return
            g.SetClip(clip)
            For r As Integer = r0 To r1
                If mYs(r) = Integer.MinValue Then Continue For
                Dim h As Integer = Rows(r).Height
                If mYs(r) >= clip.Bottom Then Exit For
                If mYs(r) + h <= clip.Top Then Continue For
                Dim c As Integer = 0
                Do While c < Cols.Count
                    If mWs(c) <= 0 Then c += 1 : Continue Do
                    Dim rc As New Rectangle(mXs(c), mYs(r), mWs(c), h)
                    Dim last As Integer = c
                    If AllowMerging <> AllowMergingEnum.None AndAlso Rows(r).AllowMerging AndAlso Not IsEmptyCell(r, c) Then
                        Do While last < Cols.Count - 1 AndAlso IsEmptyCell(r, last + 1)
                            last += 1
                            If mWs(last) > 0 Then rc.Width = mXs(last) + mWs(last) - rc.X
                        Loop
                    End If
                    PaintCell(g, r, c, rc)
                    c = last + 1
                Loop
            Next
            g.ResetClip()
        End Sub
        Private Function IsEmptyCell(ByVal row As Integer, ByVal col As Integer) As Boolean
            Dim cd As CellData = Cell(row, col, False)
            Return cd Is Nothing OrElse (CStr(If(cd.Value, "")) = "" AndAlso Not HasCheck(cd.Check) AndAlso cd.Image Is Nothing)
        End Function
        Private Shared Function HasCheck(ByVal check As CheckEnum) As Boolean
            Return check = CheckEnum.Checked OrElse check = CheckEnum.Unchecked OrElse check = CheckEnum.Grayed
        End Function
        ' Tree indent of a node row in the tree column.
        Private Function Indent(ByVal row As Integer, ByVal col As Integer) As Integer
            If col <> Tree.Column OrElse row < Rows.Fixed OrElse Not Rows(row).IsNode Then Return 0
            Return Rows(row).Node.Level * NodeIndent
        End Function
        Private Function IsHighlighted(ByVal row As Integer, ByVal col As Integer) As Boolean
            If mRow < Rows.Fixed OrElse row <> mRow Then Return False
            If HighLight = HighLightEnum.Never OrElse (HighLight = HighLightEnum.WithFocus AndAlso Not Focused) Then Return False
            Return SelectionMode = SelectionModeEnum.Row OrElse col = mCol
        End Function
        ' A w x h box placed in area by a 3 x 3 alignment code (see TextAlignEnum).
        Private Shared Function AlignBox(ByVal area As Rectangle, ByVal w As Integer, ByVal h As Integer, ByVal align As Integer) As Rectangle
            Dim hz As Integer = align \ 3, vt As Integer = align Mod 3
            Dim x As Integer = If(hz = 0, area.Left, If(hz = 1, area.Left + (area.Width - w) \ 2, area.Right - w))
            Dim y As Integer = If(vt = 0, area.Top, If(vt = 1, area.Top + (area.Height - h) \ 2, area.Bottom - h))
            Return New Rectangle(x, y, w, h)
        End Function

        ' Draws one cell (or a run of merged cells) into rc: background, grid lines, checkbox,
        ' image, text, focus rectangle.
        Friend Sub PaintCell(ByVal g As Graphics, ByVal row As Integer, ByVal col As Integer, ByVal rc As Rectangle)
            Dim st As CellStyle = DisplayStyle(row, col)
            Dim isFixed As Boolean = row < Rows.Fixed OrElse col < Cols.Fixed
            Dim lit As Boolean = Not isFixed AndAlso IsHighlighted(row, col)
            Using b As New SolidBrush(If(lit, SystemColors.Highlight, st.BackColor))
                g.FillRectangle(b, rc)
            End Using
            Using p As New Pen(If(isFixed, SystemColors.ControlDark, Color.LightGray))
                g.DrawLine(p, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1)
                g.DrawLine(p, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
            End Using
            If isFixed Then
                g.DrawLine(SystemPens.ControlLightLight, rc.Left, rc.Top, rc.Right - 2, rc.Top)
                g.DrawLine(SystemPens.ControlLightLight, rc.Left, rc.Top, rc.Left, rc.Bottom - 2)
            End If
            Dim cd As CellData = Cell(row, col, False)
            Dim area As Rectangle = Rectangle.FromLTRB(rc.Left + 2 + Indent(row, col), rc.Top + 1, rc.Right - 3, rc.Bottom - 2)
            If cd IsNot Nothing Then
                Dim align As Integer = st.ImageAlign
                If HasCheck(cd.Check) Then
                    Dim box As Rectangle = AlignBox(area, CheckSize, CheckSize, align)
                    ControlPaint.DrawCheckBox(g, box, If(cd.Check = CheckEnum.Checked, ButtonState.Checked, ButtonState.Normal) Or ButtonState.Flat)
                    If cd.Check = CheckEnum.Grayed Then g.FillRectangle(SystemBrushes.ControlDark, Rectangle.Inflate(box, -3, -3))
                    If align \ 3 = 0 Then area = Rectangle.FromLTRB(box.Right + 3, area.Top, area.Right, area.Bottom)
                End If
                If cd.Image IsNot Nothing Then
                    Dim box As Rectangle = AlignBox(area, cd.Image.Width, cd.Image.Height, align)
                    g.DrawImage(cd.Image, box)
                    If align \ 3 = 0 Then area = Rectangle.FromLTRB(box.Right + 2, area.Top, area.Right, area.Bottom)
                End If
                Dim s As String = CStr(If(cd.Value, ""))
                If s <> "" AndAlso area.Width > 0 Then
                    Dim ta As Integer = st.TextAlign
                    Dim hz As Integer = ta \ 3
                    If hz = 3 Then hz = If(Not TypeOf cd.Value Is String AndAlso IsNumeric(cd.Value), 2, 0)
                    Using sf As New StringFormat(StringFormatFlags.NoWrap), b As New SolidBrush(If(lit, SystemColors.HighlightText, st.ForeColor))
                        sf.Alignment = CType(hz, StringAlignment)
                        sf.LineAlignment = CType(ta Mod 3, StringAlignment)
                        sf.Trimming = StringTrimming.EllipsisCharacter
                        g.DrawString(s, st.Font, b, area, sf)
                    End Using
                End If
            End If
            If FocusRect <> FocusRectEnum.None AndAlso Focused AndAlso row = mRow AndAlso col = mCol Then
                ControlPaint.DrawFocusRectangle(g, rc)
            End If
        End Sub
    End Class

End Namespace
