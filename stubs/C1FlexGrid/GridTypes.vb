' Stand-in for ComponentOne FlexGrid (C1.Win.C1FlexGrid), written from this library's callers.
' The rows, columns, styles, cell ranges, enums and event arguments around the C1FlexGrid control.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Drawing

Namespace C1.Win.C1FlexGrid

    ' Text and image positions: value \ 3 is left, center, right or general; value Mod 3 is top,
    ' center or bottom. General puts numbers on the right and other values on the left.
    Public Enum TextAlignEnum
        LeftTop = 0 : LeftCenter = 1 : LeftBottom = 2
        CenterTop = 3 : CenterCenter = 4 : CenterBottom = 5
        RightTop = 6 : RightCenter = 7 : RightBottom = 8
        GeneralTop = 9 : GeneralCenter = 10 : GeneralBottom = 11
    End Enum
    Public Enum ImageAlignEnum
        LeftTop = 0 : LeftCenter = 1 : LeftBottom = 2
        CenterTop = 3 : CenterCenter = 4 : CenterBottom = 5
        RightTop = 6 : RightCenter = 7 : RightBottom = 8
    End Enum
    Public Enum TextEffectEnum : Flat = 0 : Raised = 1 : Inset = 2 : End Enum
    Public Enum CheckEnum : None = 0 : Checked = 1 : Unchecked = 2 : Grayed = 3 : End Enum
    <Flags()> Public Enum SortFlags : None = 0 : Ascending = 1 : Descending = 2 : End Enum
    Public Enum AllowMergingEnum : None = 0 : Free = 1 : End Enum
    Public Enum AllowResizingEnum : None = 0 : Columns = 1 : Rows = 2 : Both = 3 : End Enum
    Public Enum AllowSortingEnum : None = 0 : Free = 1 : End Enum
    Public Enum FocusRectEnum : None = 0 : Light = 1 : End Enum
    Public Enum HighLightEnum : Never = 0 : Always = 1 : WithFocus = 2 : End Enum
    Public Enum SelectionModeEnum : [Default] = 0 : Cell = 1 : Row = 2 : End Enum
    <Flags()> Public Enum TreeStyleFlags : None = 0 : Simple = 1 : SimpleLeaf = 2 : End Enum

    Public Delegate Sub RowColEventHandler(ByVal sender As Object, ByVal e As RowColEventArgs)
    Public Delegate Sub RangeEventHandler(ByVal sender As Object, ByVal e As RangeEventArgs)

    Public Class RowColEventArgs
        Inherits EventArgs
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Col As Integer
        Public Sub New(ByVal r As Integer, ByVal c As Integer)
            Row = r : Col = c
        End Sub
    End Class

    Public Class RangeEventArgs
        Inherits EventArgs
        Public ReadOnly Property OldRange As CellRange
        Public ReadOnly Property NewRange As CellRange
        Public Sub New(ByVal oldR As CellRange, ByVal newR As CellRange)
            OldRange = oldR : NewRange = newR
        End Sub
    End Class

    ''' <summary>Arguments for drawing one cell; DrawCell paints it the grid's own way.</summary>
    Public Class OwnerDrawCellEventArgs
        Inherits EventArgs
        Private ReadOnly mGrid As C1FlexGrid
        Public ReadOnly Property Graphics As Graphics
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Col As Integer
        Public ReadOnly Property Bounds As Rectangle
        Public Property Handled As Boolean
        Friend Sub New(ByVal grid As C1FlexGrid, ByVal g As Graphics, ByVal r As Integer, ByVal c As Integer, ByVal rc As Rectangle)
            mGrid = grid : Graphics = g : Row = r : Col = c : Bounds = rc
        End Sub
        Public Sub DrawCell()
            mGrid.PaintCell(Graphics, Row, Col, Bounds)
        End Sub
    End Class

    ' Optional cell attributes: one not set here comes from Parent, at the root from the defaults.
    ' A style handed out for a block of cells passes every change on to its cells' styles (Targets).
    Public Class CellStyle
        Private ReadOnly mValues As New Dictionary(Of String, Object)
        Friend Parent As CellStyle
        Friend Grid As C1FlexGrid
        Friend Targets As List(Of CellStyle)
        Friend Sub New(ByVal owner As C1FlexGrid, ByVal parentStyle As CellStyle)
            Grid = owner : Parent = parentStyle
        End Sub
        Friend Function GetValue(ByVal name As String) As Object
            If mValues.ContainsKey(name) Then Return mValues(name)
            If Parent IsNot Nothing Then Return Parent.GetValue(name)
            Select Case name
                Case "ForeColor" : Return SystemColors.WindowText
                Case "BackColor" : Return SystemColors.Window
                Case "Font" : Return If(Grid IsNot Nothing, Grid.Font, System.Windows.Forms.Control.DefaultFont)
                Case "TextAlign" : Return TextAlignEnum.GeneralCenter
                Case "ImageAlign" : Return ImageAlignEnum.LeftCenter
                Case Else : Return TextEffectEnum.Flat
            End Select
        End Function
        ' Sets without telling the grid (used while painting).
        Friend Sub SetRaw(ByVal name As String, ByVal value As Object)
            mValues(name) = value
        End Sub
        Friend Sub CopyTo(ByVal target As CellStyle)
            For Each kv As KeyValuePair(Of String, Object) In mValues
                target.SetRaw(kv.Key, kv.Value)
            Next
        End Sub
        Private Sub SetValue(ByVal name As String, ByVal value As Object)
            mValues(name) = value
            If Targets IsNot Nothing Then Targets.ForEach(Sub(t) t.SetRaw(name, value))
            If Grid IsNot Nothing Then Grid.Changed()
        End Sub

        Public Property ForeColor() As Color
            Get
                Return GetValue("ForeColor")
            End Get
            Set(ByVal value As Color)
                SetValue("ForeColor", value)
            End Set
        End Property
        Public Property BackColor() As Color
            Get
                Return GetValue("BackColor")
            End Get
            Set(ByVal value As Color)
                SetValue("BackColor", value)
            End Set
        End Property
        Public Property Font() As Font
            Get
                Return GetValue("Font")
            End Get
            Set(ByVal value As Font)
                SetValue("Font", value)
            End Set
        End Property
        Public Property TextAlign() As TextAlignEnum
            Get
                Return GetValue("TextAlign")
            End Get
            Set(ByVal value As TextAlignEnum)
                SetValue("TextAlign", value)
            End Set
        End Property
        Public Property ImageAlign() As ImageAlignEnum
            Get
                Return GetValue("ImageAlign")
            End Get
            Set(ByVal value As ImageAlignEnum)
                SetValue("ImageAlign", value)
            End Set
        End Property
        Public Property TextEffect() As TextEffectEnum
            Get
                Return GetValue("TextEffect")
            End Get
            Set(ByVal value As TextEffectEnum)
                SetValue("TextEffect", value)
            End Set
        End Property
    End Class

    ''' <summary>The grid's built-in styles: Normal for data cells, Fixed (based on Normal) for headers.</summary>
    Public Class CellStyleCollection
        Public ReadOnly Property Normal As CellStyle
        Friend ReadOnly Property Fixed As CellStyle
        Friend Sub New(ByVal grid As C1FlexGrid)
            Normal = New CellStyle(grid, Nothing)
            Fixed = New CellStyle(grid, Normal)
            Fixed.SetRaw("BackColor", SystemColors.Control)
            Fixed.SetRaw("ForeColor", SystemColors.ControlText)
        End Sub
    End Class

    ' What one cell holds.
    Friend Class CellData
        Public Value As Object
        Public Style As CellStyle
        Public Check As CheckEnum
        Public Image As Image
        Public UserData As Object
    End Class

    ''' <summary>Cells (r1, c1) to (r2, c2). Reading gives the top-left cell's value; writing sets every cell.</summary>
    Public Class CellRange
        Private ReadOnly mGrid As C1FlexGrid
        Public r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
        Friend Sub New(ByVal grid As C1FlexGrid, ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer)
            mGrid = grid : r1 = row1 : c1 = col1 : r2 = row2 : c2 = col2
        End Sub
        Private Function Cells() As List(Of CellData)
            Dim list As New List(Of CellData)
            For r As Integer = Math.Min(r1, r2) To Math.Max(r1, r2)
                For c As Integer = Math.Min(c1, c2) To Math.Max(c1, c2)
                    list.Add(mGrid.Cell(r, c, True))
                Next
            Next
            Return list
        End Function

        ''' <summary>The cell's own style, created when missing; for a block, a style that sets all its cells.</summary>
        Public ReadOnly Property StyleNew() As CellStyle
            Get
                Dim list As List(Of CellData) = Cells()
                For Each cd As CellData In list
                    If cd.Style Is Nothing Then cd.Style = New CellStyle(mGrid, Nothing)
                Next
                If list.Count = 1 Then Return list(0).Style
                Dim proxy As New CellStyle(mGrid, list(0).Style) With {.Targets = New List(Of CellStyle)}
                For Each cd As CellData In list
                    proxy.Targets.Add(cd.Style)
                Next
                Return proxy
            End Get
        End Property
        ''' <summary>The top-left cell's own style, or Nothing.</summary>
        Public ReadOnly Property Style() As CellStyle
            Get
                Dim cd As CellData = mGrid.Cell(r1, c1, False)
                Return If(cd Is Nothing, Nothing, cd.Style)
            End Get
        End Property
        ''' <summary>The style the top-left cell is drawn with.</summary>
        Public ReadOnly Property StyleDisplay() As CellStyle
            Get
                Return mGrid.DisplayStyle(r1, c1)
            End Get
        End Property
        Public Property Checkbox() As CheckEnum
            Get
                Return mGrid.GetCellCheck(r1, c1)
            End Get
            Set(ByVal value As CheckEnum)
                For Each cd As CellData In Cells()
                    cd.Check = value
                Next
                mGrid.Changed()
            End Set
        End Property
        Public Property UserData() As Object
            Get
                Dim cd As CellData = mGrid.Cell(r1, c1, False)
                Return If(cd Is Nothing, Nothing, cd.UserData)
            End Get
            Set(ByVal value As Object)
                For Each cd As CellData In Cells()
                    cd.UserData = value
                Next
            End Set
        End Property
        ''' <summary>Fills the block from text whose rows are split by CR and columns by Tab; cells the text does not reach become "".</summary>
        Public WriteOnly Property Clip() As String
            Set(ByVal value As String)
                Dim lines() As String = Split(Replace(If(value, ""), vbLf, ""), vbCr)
                For r As Integer = Math.Min(r1, r2) To Math.Max(r1, r2)
                    Dim i As Integer = r - Math.Min(r1, r2)
                    Dim parts() As String = If(i <= UBound(lines), Split(lines(i), vbTab), New String() {})
                    For c As Integer = Math.Min(c1, c2) To Math.Max(c1, c2)
                        Dim j As Integer = c - Math.Min(c1, c2)
                        mGrid.Item(r, c) = If(j <= UBound(parts), parts(j), "")
                    Next
                Next
            End Set
        End Property
    End Class

    ''' <summary>Tree information of a row; Expanded is kept but hides no rows.</summary>
    Public Class Node
        Public Property Level As Integer
        Public Property Expanded As Boolean = True
    End Class

    Public Class GridTree
        Public Property Style As TreeStyleFlags = TreeStyleFlags.SimpleLeaf
        ''' <summary>The column whose text is indented by node level; -1 for none.</summary>
        Public Property Column As Integer = -1
    End Class

    Public Class Row
        Private ReadOnly mRows As RowCollection
        Friend ReadOnly Cells As New Dictionary(Of Column, CellData)
        Private mHeight As Integer = -1
        Friend Sub New(ByVal rows As RowCollection)
            mRows = rows
        End Sub
        ''' <summary>Height in pixels; Rows.DefaultSize until set.</summary>
        Public Property Height() As Integer
            Get
                Return If(mHeight < 0, mRows.DefaultSize, mHeight)
            End Get
            Set(ByVal value As Integer)
                mHeight = value
            End Set
        End Property
        Public Property Visible As Boolean = True
        Public Property IsNode As Boolean
        ''' <summary>The row's tree node (kept for every row; it counts only while IsNode).</summary>
        Public ReadOnly Property Node As New Node
        ''' <summary>When set (and the grid's AllowMerging is not None), text runs on over empty cells to its right.</summary>
        Public Property AllowMerging As Boolean
        Public Property UserData As Object
    End Class

    Public Class Column
        Private ReadOnly mCols As ColumnCollection
        Private mWidth As Integer = -1
        Friend Sub New(ByVal cols As ColumnCollection)
            mCols = cols
        End Sub
        Public ReadOnly Property Index() As Integer
            Get
                Return mCols.IndexOf(Me)
            End Get
        End Property
        ''' <summary>Width in pixels; the default width from ColumnInfo until set.</summary>
        Public Property Width() As Integer
            Get
                Return If(mWidth < 0, mCols.DefaultSize, mWidth)
            End Get
            Set(ByVal value As Integer)
                mWidth = value
            End Set
        End Property
        Public ReadOnly Property WidthDisplay() As Integer
            Get
                Return Width
            End Get
        End Property
        Public Property Visible As Boolean = True
        Public Property Name As String = ""
        ''' <summary>Kept only; the stand-in merges by row (see Row.AllowMerging).</summary>
        Public Property AllowMerging As Boolean
        ''' <summary>Kept only; the stand-in does not sort.</summary>
        Public Property Sort As SortFlags
        ''' <summary>Alignment of the column's data cells unless a cell style sets its own.</summary>
        Public Property TextAlign As TextAlignEnum = TextAlignEnum.GeneralCenter
        ''' <summary>Alignment of the column's fixed (header) cells unless a cell style sets its own.</summary>
        Public Property TextAlignFixed As TextAlignEnum = TextAlignEnum.GeneralCenter
    End Class

    Public Class RowCollection
        Private ReadOnly mGrid As C1FlexGrid
        Friend ReadOnly List As New List(Of Row)
        Friend Sub New(ByVal grid As C1FlexGrid)
            mGrid = grid
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return List(index)
            End Get
        End Property
        ''' <summary>Setting it adds empty rows at the end or removes rows from the end.</summary>
        Public Property Count() As Integer
            Get
                Return List.Count
            End Get
            Set(ByVal value As Integer)
                value = Math.Max(0, value)
                If value < List.Count Then List.RemoveRange(value, List.Count - value)
                Do While List.Count < value
                    List.Add(New Row(Me))
                Loop
                mGrid.RowsChanged()
            End Set
        End Property
        ''' <summary>How many rows at the top are headers (not scrolled, not selectable).</summary>
        Public Property Fixed As Integer = 1
        Public Property DefaultSize As Integer = 18
    End Class

    Public Class ColumnCollection
        Implements IEnumerable
        Private ReadOnly mGrid As C1FlexGrid
        Private ReadOnly mList As New List(Of Column)
        Friend DefaultSize As Integer = 90
        Friend Sub New(ByVal grid As C1FlexGrid)
            mGrid = grid
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return mList(index)
            End Get
        End Property
        ''' <summary>The column of that Name (not case-sensitive), or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Column
            Get
                Return mList.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Friend Function IndexOf(ByVal col As Column) As Integer
            Return mList.IndexOf(col)
        End Function
        ''' <summary>Setting it adds empty columns at the end or removes columns (and their cells) from the end.</summary>
        Public Property Count() As Integer
            Get
                Return mList.Count
            End Get
            Set(ByVal value As Integer)
                Do While mList.Count > Math.Max(0, value)
                    For Each r As Row In mGrid.Rows.List
                        r.Cells.Remove(mList(mList.Count - 1))
                    Next
                    mList.RemoveAt(mList.Count - 1)
                Loop
                Do While mList.Count < value
                    mList.Add(New Column(Me))
                Loop
                mGrid.ColsChanged()
            End Set
        End Property
        ''' <summary>How many columns at the left are fixed (not scrolled sideways).</summary>
        Public Property Fixed As Integer = 1
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

End Namespace

Namespace C1.Win.C1FlexGrid.Util.BaseControls
    Public Enum BorderStyleEnum : None = 0 : FixedSingle = 1 : Fixed3D = 2 : End Enum
End Namespace
