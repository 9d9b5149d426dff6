' Stand-in for ComponentOne Excel for .NET (C1.C1Excel), which no package registry serves.
' Only the members that this library calls, written from its callers; the file reading is
' handed to ExcelDataReader (.xls and .xlsx). Rows and columns are 0-based.
Imports System.IO
Imports ExcelDataReader

Namespace C1.C1Excel

    Public Class C1XLBook
        Implements IDisposable

        Private ReadOnly mcolSheets As New XLSheetCollection

        Public ReadOnly Property Sheets() As XLSheetCollection
            Get
                Return mcolSheets
            End Get
        End Property

        ' A file that can't be read raises the reader's error.
        Public Sub Load(ByVal fileName As String)
            mcolSheets.Clear()
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(fs)
                    Do
                        Dim sheet As New XLSheet(reader.Name)
                        Dim lRow As Integer = 0
                        ' Only each cell's value and the merged ranges are taken from the file;
                        ' the styles and formats that ComponentOne's own Load reads are not kept
                        ' in this stub.
                        Do While reader.Read()
                            For lCol As Integer = 0 To reader.FieldCount - 1
                                Dim v As Object = reader.GetValue(lCol)
                                If Not v Is Nothing Then sheet(lRow, lCol).Value = v
                            Next
                            lRow += 1
                        Loop
                        If Not reader.MergeCells Is Nothing Then
                            For Each r As CellRange In reader.MergeCells
                                sheet.MergedCells.Add(New XLCellRange(r.FromRow, r.ToRow, r.FromColumn, r.ToColumn))
                            Next
                        End If
                        mcolSheets.Add(sheet)
                    Loop While reader.NextResult()
                End Using
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mcolSheets.Clear()
        End Sub
    End Class

    Public Class XLSheetCollection
        Inherits List(Of XLSheet)

        Default Public Overloads ReadOnly Property Item(ByVal sheetName As String) As XLSheet
            Get
                Return Find(Function(s) s.Name = sheetName)
            End Get
        End Property
    End Class

    Public Class XLSheet
        Private ReadOnly mdicCells As New Dictionary(Of Long, XLCell)
        Private mlRows As Integer
        Private mlCols As Integer

        Public Sub New(ByVal sheetName As String)
            Name = sheetName
            Rows = New XLCountCollection(Function() mlRows)
            Columns = New XLCountCollection(Function() mlCols)
        End Sub

        Public Property Name() As String
        Public ReadOnly Property Rows() As XLCountCollection
        Public ReadOnly Property Columns() As XLCountCollection
        Public ReadOnly Property MergedCells() As New List(Of XLCellRange)

        ' Any cell can be asked for; past the used range it is empty, and a value set there widens
        ' the used range and is kept.
        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal col As Integer) As XLCell
            Get
                Dim lKey As Long = CLng(row) * 65536 + col
                Dim cell As XLCell = Nothing
                If Not mdicCells.TryGetValue(lKey, cell) Then
                    cell = New XLCell(Sub()
                                          mlRows = Math.Max(mlRows, row + 1)
                                          mlCols = Math.Max(mlCols, col + 1)
                                      End Sub)
                    mdicCells(lKey) = cell
                End If
                Return cell
            End Get
        End Property
    End Class

    Public Class XLCountCollection
        Private ReadOnly mfnCount As Func(Of Integer)

        Friend Sub New(ByVal fnCount As Func(Of Integer))
            mfnCount = fnCount
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mfnCount()
            End Get
        End Property
    End Class

    Public Class XLCell
        Private ReadOnly mfnSet As Action
        Private mvValue As Object

        Friend Sub New(ByVal fnSet As Action)
            mfnSet = fnSet
        End Sub

        Public Property Value() As Object
            Get
                Return mvValue
            End Get
            Set(ByVal v As Object)
                mvValue = v
                If Not v Is Nothing Then mfnSet()
            End Set
        End Property

        Public ReadOnly Property Text() As String
            Get
                If mvValue Is Nothing Then Return ""
                Return mvValue.ToString()
            End Get
        End Property
    End Class

    Public Class XLCellRange
        Public Sub New(ByVal rowFrom As Integer, ByVal rowTo As Integer, ByVal colFrom As Integer, ByVal colTo As Integer)
            Me.RowFrom = rowFrom
            Me.RowTo = rowTo
            Me.ColumnFrom = colFrom
            Me.ColumnTo = colTo
        End Sub

        Public ReadOnly Property RowFrom() As Integer
        Public ReadOnly Property RowTo() As Integer
        Public ReadOnly Property ColumnFrom() As Integer
        Public ReadOnly Property ColumnTo() As Integer

        Public Function Contains(ByVal rng As XLCellRange) As Boolean
            Return rng.RowFrom >= RowFrom AndAlso rng.RowTo <= RowTo AndAlso rng.ColumnFrom >= ColumnFrom AndAlso rng.ColumnTo <= ColumnTo
        End Function
    End Class

End Namespace
