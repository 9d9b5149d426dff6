' Helper routines for C1FlexGrid grids. They check column names and cell positions, and set
' colour, alignment, text effect, image alignment, font or UserData on one cell or a rectangle of
' cells. They also set one property on every row or column of a collection, read cell colours and
' UserData, measure grid size, handle clipboard keys and help with owner drawing. Single-cell
' overloads forward to the range overloads, using the same cell as both corners, and OLE colour
' overloads convert with ColorTranslator.FromOle before forwarding. No state is kept between
' calls; each routine works only on the grid or collection passed in.
Imports C1.Win.C1FlexGrid

Module ModuleGridConvert
    ''' <summary>
    ''' Scans the columns in order and stops at the first one whose Name equals sName; an empty
    ''' collection gives False.
    ''' </summary>
    Friend Function CheckExistColName(ByVal colsTarget As ColumnCollection, ByVal sName As String) As Boolean
        CheckExistColName = False
        For Each col As Column In colsTarget
            If col.Name = sName Then
                CheckExistColName = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' True only for a scrollable cell that is neither in the last row nor in the last column; any
    ''' exception during the test, for example from a grid of Nothing, gives False.
    ''' </summary>
    Friend Function CheckGridEnablePos(ByVal gridTarget As C1FlexGrid, ByVal lRow As Integer, ByVal lCol As Integer) As Boolean
        CheckGridEnablePos = False
        Try
            ' Example: with Rows.Fixed = 1 and Rows.Count = 10, rows 1 to 8 pass and row 9 fails;
            ' columns follow the same rule. Non-short-circuit And evaluates all four tests.
            CheckGridEnablePos = (lRow >= gridTarget.Rows.Fixed And lRow < gridTarget.Rows.Count - 1 And _
                                    lCol >= gridTarget.Cols.Fixed And lCol < gridTarget.Cols.Count - 1)
        Catch
            CheckGridEnablePos = False
            Err.Clear()
        End Try
    End Function
    '   指定セル範囲に Fore ColorをOLE型で設定(OLE型→Windows型)
    Friend Sub SetGridForeColorOLE(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                                                                              ByVal r2 As Integer, ByVal c2 As Integer, ByVal oleColor As Integer)
        ' The OLE colour integer is converted to a System.Drawing.Color, and the range overload
        ' does the work.
        Dim systemColor As System.Drawing.Color = ColorTranslator.FromOle(oleColor)
        SetGridForeColor(grid, r1, c1, r2, c2, systemColor)
    End Sub

    '   セル(r,c)に ForeColor(OLE-Color)を設定
    Friend Sub SetGridForeColorOLE(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                                                                              ByVal oleColor As Integer)
        Dim systemColor As System.Drawing.Color = ColorTranslator.FromOle(oleColor)
        SetGridForeColor(grid, r1, c1, r1, c1, systemColor)
    End Sub

    '   セル範囲(r1,c1) - (r2,c2)に ForeColor(COLOR)を設定
    Friend Sub SetGridForeColor(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal systemColor As System.Drawing.Color)
        Dim targetRange As CellRange
        ' An end corner of 0 means "same as the start", so row 0 or column 0 can never be given as
        ' an explicit end; for example (3,2,0,0) styles only cell (3,2).
        If r2 = 0 Then r2 = r1
        If c2 = 0 Then c2 = c1

        Dim wWork As Integer
        ' Reversed corners are swapped so that the loops always run upward; for example (5,1,2,4)
        ' becomes rows 2 to 5 and columns 1 to 4.
        If r1 > r2 Then wWork = r1 : r1 = r2 : r2 = wWork
        If c1 > c2 Then wWork = c1 : c1 = c2 : c2 = wWork

        For Row As Integer = r1 To r2
            For Col As Integer = c1 To c2
                ' StyleNew gives the cell its own style (creating one if it has none), so only
                ' this cell changes and the grid's shared styles stay as they are. This loop has
                ' no Try, so an index outside the grid raises to the caller.
                targetRange = grid.GetCellRange(Row, Col)
                targetRange.StyleNew.ForeColor = systemColor
            Next
        Next
    End Sub
    '   セル(r,c)に ForeColor(COLOR)を設定
    Friend Sub SetGridForeColor(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal systemColor As System.Drawing.Color)
        SetGridForeColor(grid, r1, c1, r1, c1, systemColor)
    End Sub

    '   指定セル範囲に Back ColorをOLE型で設定(OLE型→Windows型)
    Friend Sub SetGridBackColorOLE(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                                                                              ByVal r2 As Integer, ByVal c2 As Integer, ByVal oleColor As Integer)
        Dim systemColor As System.Drawing.Color = ColorTranslator.FromOle(oleColor)
        SetGridBackColor(grid, r1, c1, r2, c2, systemColor)
    End Sub

    '   セル(r,c)に BackColor(OLE-Color)を設定
    Friend Sub SetGridBackColorOLE(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                                                                              ByVal oleColor As Integer)
        Dim systemColor As System.Drawing.Color = ColorTranslator.FromOle(oleColor)
        SetGridBackColor(grid, r1, c1, r1, c1, systemColor)
    End Sub

    '   セル範囲(r1,c1) - (r2,c2)に BackColor(COLOR)を設定
    Friend Sub SetGridBackColor(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                                    ByVal systemColor As System.Drawing.Color)
        ' Same corner rules as SetGridForeColor: 0 means the start corner, and reversed corners
        ' are swapped. i and j serve as swap temporaries before they become loop counters.
        Dim targetRange As CellRange, i As Integer, j As Integer
        If r2 = 0 Then r2 = r1
        If c2 = 0 Then c2 = c1

        If r1 > r2 Then i = r1 : r1 = r2 : r2 = i
        If c1 > c2 Then j = c1 : c1 = c2 : c2 = j
        ' Any failure, such as a cell outside the grid, ends the loop silently; cells already
        ' styled before the failure keep their new colour.
        Try

            For i = r1 To r2
                For j = c1 To c2
                    targetRange = grid.GetCellRange(i, j)
                    targetRange.StyleNew.BackColor = systemColor
                Next
            Next
        Catch
            Err.Clear()
        End Try

    End Sub
    '   セル(r,c)に BackColor(COLOR)を設定
    Friend Sub SetGridBackColor(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                                                                    ByVal systemColor As System.Drawing.Color)
        SetGridBackColor(grid, r1, c1, r1, c1, systemColor)
    End Sub

    '   セル(r,c)に TextAlign表示 指定
    Friend Sub SetGridTextAlign(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                                   ByVal textAlignValue As TextAlignEnum)
        SetGridTextAlign(grid, r1, c1, r1, c1, textAlignValue)
    End Sub
    '   指定セル範囲に TextAlign表示 指定
    Friend Sub SetGridTextAlign(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                         ByVal r2 As Integer, ByVal c2 As Integer, ByVal textAlignValue As TextAlignEnum)
        ' Uses the same corner rules and the same silent stop on failure as SetGridBackColor,
        ' applying TextAlign instead of a colour.
        Dim targetRange As CellRange, i As Integer, j As Integer
        If r2 = 0 Then r2 = r1
        If c2 = 0 Then c2 = c1

        If r1 > r2 Then i = r1 : r1 = r2 : r2 = i
        If c1 > c2 Then j = c1 : c1 = c2 : c2 = j
        Try

            For i = r1 To r2
                For j = c1 To c2
                    targetRange = grid.GetCellRange(i, j)
                    targetRange.StyleNew.TextAlign = textAlignValue
                Next
                'Next Column
            Next ' Row
        Catch
            Err.Clear()
        End Try

    End Sub

    '   セル(r,c)に Text Effect 指定
    Friend Sub SetGridTextEffect(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                             ByVal textEffectValue As TextEffectEnum)
        SetGridTextEffect(grid, r1, c1, r1, c1, textEffectValue)
    End Sub
    '   指定セル範囲に Text Effect 指定
    Friend Sub SetGridTextEffect(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                        ByVal r2 As Integer, ByVal c2 As Integer, ByVal textEffectValue As TextEffectEnum)
        ' Uses the same corner rules and the same silent stop on failure, applying TextEffect to
        ' each cell's own style.
        Dim targetRange As CellRange, i As Integer, j As Integer
        If r2 = 0 Then r2 = r1
        If c2 = 0 Then c2 = c1

        If r1 > r2 Then i = r1 : r1 = r2 : r2 = i
        If c1 > c2 Then j = c1 : c1 = c2 : c2 = j
        Try

            For i = r1 To r2
                For j = c1 To c2
                    targetRange = grid.GetCellRange(i, j)
                    targetRange.StyleNew.TextEffect = textEffectValue
                Next
            Next
        Catch
            Err.Clear()
        End Try

    End Sub

    '   セル(r,c)に Image Align 指定
    Friend Sub SetGridImageAlign(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                                ByVal ImageAlignValue As ImageAlignEnum)
        SetGridImageAlign(grid, r1, c1, r1, c1, ImageAlignValue)
    End Sub
    '   指定セル範囲に Image Align 指定
    Friend Sub SetGridImageAlign(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
                ByVal r2 As Integer, ByVal c2 As Integer, ByVal ImageAlignValue As ImageAlignEnum)
        ' Uses the same corner rules and the same silent stop on failure, applying ImageAlign to
        ' each cell's own style.
        Dim targetRange As CellRange, i As Integer, j As Integer
        If r2 = 0 Then r2 = r1
        If c2 = 0 Then c2 = c1

        If r1 > r2 Then i = r1 : r1 = r2 : r2 = i
        If c1 > c2 Then j = c1 : c1 = c2 : c2 = j
        Try

            For i = r1 To r2
                For j = c1 To c2
                    targetRange = grid.GetCellRange(i, j)
                    targetRange.StyleNew.ImageAlign = ImageAlignValue
                Next
            Next
        Catch
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Single-cell form; a name of "" or a size or style of -1 means "keep what the cell shows
    ''' now", resolved in the range overload.
    ''' </summary>
    Friend Sub SetGridFont(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, Optional ByVal sFontName As String = "", Optional ByVal wFontSize As Single = -1, Optional ByVal nFontStyle As System.Drawing.FontStyle = -1)
        SetGridFont(grid, r1, c1, r1, c1, sFontName, wFontSize, nFontStyle)
    End Sub
    '   選択セル範囲に文字フォント、サイズ、スタイル指定。Grid指定セル
    Friend Sub SetGridFont(ByRef grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, _
        ByVal r2 As Integer, ByVal c2 As Integer, Optional ByVal sFontName As String = "", Optional ByVal wFontSize As Single = -1, _
                                                                                                Optional ByVal nFontStyle As System.Drawing.FontStyle = -1)
        Dim targetRange As CellRange, i As Integer, j As Integer
        If r2 = 0 Then r2 = r1
        If c2 = 0 Then c2 = c1

        If r1 > r2 Then i = r1 : r1 = r2 : r2 = i
        If c1 > c2 Then j = c1 : c1 = c2 : c2 = j
        ' After the swap this is the top-left cell, and its displayed font supplies any part the
        ' caller left at its default.
        targetRange = grid.GetCellRange(r1, c1)

        ' Example: SetGridFont(g, 2, 3, wFontSize:=12) keeps the name and style shown in cell
        ' (2,3) and changes only the size. Reading the font is outside the Try, so a bad start
        ' cell raises to the caller.
        If sFontName = "" Then sFontName = targetRange.StyleDisplay.Font.Name
        If wFontSize = -1 Then wFontSize = targetRange.StyleDisplay.Font.Size
        If nFontStyle = -1 Then nFontStyle = targetRange.StyleDisplay.Font.Style

        ' One Font object is built and assigned to every cell in the range, so all cells share the
        ' same instance.
        Dim useFont As New System.Drawing.Font(sFontName, wFontSize, nFontStyle) '1   Style경우 FontStyle. Regular  Bold  Italic  Underline  Strikeout
        Try
            For i = r1 To r2
                For j = c1 To c2
                    targetRange = grid.GetCellRange(i, j)
                    targetRange.StyleNew.Font = useFont
                Next
                'Next Column
            Next ' Row
        Catch
            Err.Clear()
        End Try


    End Sub

    '   セル範囲(r1,c1) - (r2,c2)に UserDataを設定
    Friend Sub SetGridUserData(ByVal grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal sUserData As String)
        ' Same 0-means-start rule as the style setters, but corners are not swapped here;
        ' GetCellRange receives them as given.
        If r2 = 0 Then r2 = r1
        If c2 = 0 Then c2 = c1
        Dim targetRange As CellRange = grid.GetCellRange(r1, c1, r2, c2)
        targetRange.UserData = sUserData
    End Sub
    '   セル(r,c)に UserDataを設定
    Friend Sub SetGridUserData(ByVal grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal sUserData As String)
        SetGridUserData(grid, r1, c1, r1, c1, sUserData)
    End Sub

    '   行のUserDataを検索、見つからない場合は -1
    Friend Function FindRowUserData(ByVal grid As C1FlexGrid, ByVal strFind As String, ByVal rowStart As Integer, ByVal caseSensitive As Boolean, ByVal fullMatch As Boolean, ByVal wrap As Boolean) As Integer
        If wrap Then MsgBox("wrap未作成", MsgBoxStyle.OkOnly)
        ' A negative start is clamped to row 0, so the search then includes fixed rows.
        If rowStart < 0 Then rowStart = 0
        Dim i As Integer
        Dim sData As String
        For i = rowStart To grid.Rows.Count - 1
            ' Each row's UserData is read through ThatsNull before it is compared.
            sData = ThatsNull(grid.Rows(i).UserData)
            ' For a case-insensitive search both sides are upper-cased; strFind is re-upper-cased
            ' on each row, which leaves it unchanged after the first.
            If Not caseSensitive Then
                sData = sData.ToUpper()
                strFind = strFind.ToUpper()
            End If
            ' For a partial match the row text is cut to the length of strFind, giving a prefix
            ' test. Example: "ABC123" vs "ABC" matches, but "AB" vs "ABC" does not, because
            ' shorter text is not padded.
            If Not fullMatch Then
                If sData.Length > strFind.Length Then sData = Left(sData, strFind.Length)
            End If
            If sData = strFind Then
                Exit For
            End If
        Next
        ' When no row matches, the loop leaves i at Rows.Count, which is turned into -1.
        If i > grid.Rows.Count - 1 Then i = -1
        Return i
    End Function

    ''' <summary>
    ''' Each routine in this group sets one property on every member of the collection, fixed rows
    ''' or columns included, and does nothing when the collection is Nothing.
    ''' </summary>
    Friend Sub SetGridAllColAllowMerging(ByVal colCollection As ColumnCollection, ByVal bColAllowMerging As Boolean)
        If colCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To colCollection.Count - 1
                colCollection(i).AllowMerging = bColAllowMerging
            Next
        End If
    End Sub

    Friend Sub SetGridAllColSort(ByVal colCollection As ColumnCollection, ByVal sortValue As SortFlags)
        If colCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To colCollection.Count - 1
                colCollection(i).Sort = sortValue
            Next
        End If
    End Sub

    ''' <summary>
    ''' TextAlignFixed affects how a column's fixed cells are aligned, whereas TextAlign (next
    ''' routine) affects its scrollable cells.
    ''' </summary>
    Friend Sub SetGridAllColTextAlignFixed(ByVal colCollection As ColumnCollection, ByVal textAlignValue As TextAlignEnum)
        If colCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To colCollection.Count - 1
                colCollection(i).TextAlignFixed = textAlignValue
            Next
        End If
    End Sub

    Friend Sub SetGridAllColTextAlign(ByVal colCollection As ColumnCollection, ByVal textAlignValue As TextAlignEnum)
        If colCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To colCollection.Count - 1
                colCollection(i).TextAlign = textAlignValue
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every column gets the same width, including any fixed header column.
    ''' </summary>
    Friend Sub SetGridAllColWidth(ByVal colCollection As ColumnCollection, ByVal lColWidth As Integer)
        If colCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To colCollection.Count - 1
                colCollection(i).Width = lColWidth
            Next
        End If
    End Sub

    Friend Sub SetGridAllColVisible(ByVal colCollection As ColumnCollection, ByVal bColVisible As Boolean)
        If colCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To colCollection.Count - 1
                colCollection(i).Visible = bColVisible
            Next
        End If
    End Sub

    Friend Sub SetGridAllRowAllowMerging(ByVal rowCollection As RowCollection, ByVal bRowAllowMerging As Boolean)
        If rowCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To rowCollection.Count - 1
                rowCollection(i).AllowMerging = bRowAllowMerging
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every row gets the same height, including fixed header rows.
    ''' </summary>
    Friend Sub SetGridAllRowHeight(ByVal rowCollection As RowCollection, ByVal lRowHeight As Integer)
        If rowCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To rowCollection.Count - 1
                rowCollection(i).Height = lRowHeight
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets IsNode on every row, fixed rows included.
    ''' </summary>
    Friend Sub SetGridAllRowIsNode(ByVal rowCollection As RowCollection, ByVal bRowIsNode As Boolean)
        If rowCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To rowCollection.Count - 1
                rowCollection(i).IsNode = bRowIsNode
            Next
        End If
    End Sub

    Friend Sub SetGridAllRowVisible(ByVal rowCollection As RowCollection, ByVal bRowVisible As Boolean)
        If rowCollection IsNot Nothing Then
            Dim i As Integer
            For i = 0 To rowCollection.Count - 1
                rowCollection(i).Visible = bRowVisible
            Next
        End If
    End Sub

    '   セル(r,c)の BackColorを取得
    Friend Function GetGridCellBackColor(ByRef gridTarget As C1FlexGrid, ByVal lRow As Integer, ByVal lCol As Integer) As System.Drawing.Color
        ' A cell with its own style reports its displayed back colour; otherwise the grid's Normal
        ' style colour is used.
        Try
            Dim targetRange As CellRange = gridTarget.GetCellRange(lRow, lCol)
            If targetRange.Style IsNot Nothing Then
                GetGridCellBackColor = targetRange.StyleDisplay.BackColor
            Else
                GetGridCellBackColor = gridTarget.Styles.Normal.BackColor
            End If
        Catch
            ' Any failure, such as a cell outside the grid, yields White instead of raising.
            GetGridCellBackColor = System.Drawing.Color.White
            Err.Clear()
        End Try
    End Function

    '   セル(r,c)の ForeColorを取得
    Friend Function GetGridCellForeColor(ByRef gridTarget As C1FlexGrid, ByVal lRow As Integer, ByVal lCol As Integer) As System.Drawing.Color
        ' Same choice of colour source as GetGridCellBackColor, but without a Try, so a bad cell
        ' index raises to the caller.
        Dim targetRange As CellRange = gridTarget.GetCellRange(lRow, lCol)
        If targetRange.Style IsNot Nothing Then
            GetGridCellForeColor = targetRange.StyleDisplay.ForeColor
        Else
            GetGridCellForeColor = gridTarget.Styles.Normal.ForeColor
        End If
    End Function

    '   セル(r,c)の UserDataを取得
    Friend Function GetGridCellUserData(ByRef grid As C1FlexGrid, ByVal lRow As Integer, ByVal lCol As Integer) As String
        ' The cell's UserData passes through ThatsNull; any exception returns "".
        GetGridCellUserData = ""
        Try
            GetGridCellUserData = ThatsNull(grid.GetCellRange(lRow, lCol).UserData)
        Catch
            GetGridCellUserData = ""
        End Try
    End Function

    ''' <summary>
    ''' Border thickness in pixels on one side: 0 for no border, 2 for Fixed3D, and 1 for every
    ''' other style.
    ''' </summary>
    Friend Function GetGridEdgeWidth(ByRef gridTarget As C1FlexGrid) As Integer
        Select Case gridTarget.BorderStyle
            Case C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
                GetGridEdgeWidth = 0
            Case C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Fixed3D
                GetGridEdgeWidth = 2
            Case Else
                GetGridEdgeWidth = 1
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as GetGridEdgeWidth, kept separate for the vertical direction.
    ''' </summary>
    Friend Function GetGridEdgeHeight(ByRef gridTarget As C1FlexGrid) As Integer
        Select Case gridTarget.BorderStyle
            Case C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
                GetGridEdgeHeight = 0
            Case C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Fixed3D
                GetGridEdgeHeight = 2
            Case Else
                GetGridEdgeHeight = 1
        End Select
    End Function

    '   表示行の高さ合計 + 枠
    Friend Function GetGridHeight(ByRef gridTarget As C1FlexGrid) As Integer
        Dim i As Integer, lHeight As Integer
        With gridTarget
            ' Adds up only visible rows, fixed rows included, using each row's Height property.
            For i = 0 To .Rows.Count - 1
                If .Rows(i).Visible Then lHeight = lHeight + .Rows(i).Height
            Next
        End With
        ' The border is counted twice, once for the top and once for the bottom. Example: three
        ' visible rows of 20 with Fixed3D give 60 + 2*2 = 64.
        Return lHeight + GetGridEdgeHeight(gridTarget) * 2
    End Function

    '   表示列の幅合計 + 枠
    Friend Function GetGridTotalColWidth(ByRef gridTarget As C1FlexGrid) As Integer
        Dim i As Integer, lWidth As Integer
        With gridTarget
            For i = 0 To .Cols.Count - 1
                ' WidthDisplay gives the width a column actually shows; hidden columns add
                ' nothing, and the border is added on both sides.
                If .Cols(i).Visible Then lWidth = lWidth + .Cols(i).WidthDisplay
            Next
        End With
        Return lWidth + GetGridEdgeWidth(gridTarget) * 2
    End Function

    '   Delete / Ctrl+C / Ctrl+V / Ctrl+X の処理
    Friend Sub HandleGridClipBoard(ByVal gridTarget As C1FlexGrid, ByVal e As KeyEventArgs, Optional ByVal bAllowTab As Boolean = False)
        Dim sText As String
        Dim bSkip As Boolean = False
        ' Nothing happens when editing is disabled or when the cursor is outside the scrollable
        ' cells, such as on a header.
        If Not gridTarget.AllowEditing Then
            bSkip = True
        ElseIf gridTarget.Row < gridTarget.Rows.Fixed OrElse Not (gridTarget.Row < gridTarget.Rows.Count) Then
            bSkip = True
        ElseIf gridTarget.Col < gridTarget.Cols.Fixed OrElse Not (gridTarget.Col < gridTarget.Cols.Count) Then
            bSkip = True
        End If

        If Not bSkip Then
            If e.KeyCode = Keys.Delete AndAlso Not e.Shift Then
                ' Delete without Shift only opens the editor with empty text, and the cell changes
                ' once that edit is committed. A cell that starts no editor is left as it is.
                gridTarget.StartEditing()
                If Not gridTarget.Editor Is Nothing Then gridTarget.Editor.Text = ""
            ElseIf e.KeyCode = Keys.C AndAlso e.Control Then
                ' The clipboard is cleared first, so copying an empty cell leaves the clipboard
                ' empty.
                Clipboard.Clear()
                If Len(ThatsNull(gridTarget(gridTarget.Row, gridTarget.Col))) > 0 Then Clipboard.SetText(ThatsNull(gridTarget(gridTarget.Row, gridTarget.Col)))
            ElseIf e.KeyCode = Keys.V AndAlso e.Control Then
                sText = Clipboard.GetText()
                ' With bAllowTab, only the text before the first tab is kept. Example: "a<tab>b"
                ' becomes "a", but "<tab>b" is pasted whole because LastIndexOf returns 0 there.
                If bAllowTab Then
                    If sText.LastIndexOf(vbTab) > 0 Then
                        Dim parts As String() = sText.Split(New Char() {ControlChars.Tab})
                        sText = parts(0)
                    End If
                End If
                ' Empty clipboard text starts no editor. Otherwise the text is put into whatever
                ' editor StartEditing opened, and the cell changes only when that edit is
                ' committed.
                If Len(sText) > 0 Then
                    gridTarget.StartEditing()
                    If TypeOf gridTarget.Editor Is TextBox Then
                        Dim editText As TextBox = CType(gridTarget.Editor, TextBox)
                        editText.Text = sText
                        editText.SelectionStart = sText.Length
                    ElseIf TypeOf gridTarget.Editor Is ComboBox Then
                        Dim editCombo As ComboBox = CType(gridTarget.Editor, ComboBox)
                        Dim i As Integer
                        ' Looks for an item whose text equals the pasted text exactly; when none
                        ' does, i ends equal to Items.Count.
                        For i = 0 To editCombo.Items.Count - 1
                            If editCombo.Items(i).ToString() = sText Then
                                Exit For
                            End If
                        Next
                        ' A DropDownList accepts only an existing item, so text that matches no
                        ' item is ignored. Editable combos instead clear the selection and take
                        ' the text directly, with the caret at its end.
                        If editCombo.DropDownStyle = ComboBoxStyle.DropDownList Then
                            If i < editCombo.Items.Count Then editCombo.SelectedIndex = i
                        Else
                            If i < editCombo.Items.Count Then
                                editCombo.SelectedIndex = i
                            Else
                                editCombo.SelectedIndex = -1
                                editCombo.Text = sText
                                editCombo.SelectionStart = sText.Length
                            End If
                        End If
                    End If
                End If
            ElseIf e.KeyCode = Keys.X And e.Control Then
                ' Cut is done as a copy followed by a delete, through two synthetic key events.
                ' Keys.Control is combined into the copy event so that its Control flag is set.
                HandleGridClipBoard(gridTarget, New KeyEventArgs(Keys.C Or Keys.Control), False)
                HandleGridClipBoard(gridTarget, New KeyEventArgs(Keys.Delete), False)
            End If
        End If
    End Sub

    '   指定列の右端に点線を描画
    Friend Sub DrawGridQuantDotedLine(ByVal gridTarget As C1FlexGrid, ByVal e As OwnerDrawCellEventArgs, ByVal lColTarget As Integer)
        ' The cell is drawn normally first, so any extra lines land on top of its contents.
        e.DrawCell()
        ' Only scrollable cells of the chosen column get the extra lines; fixed header rows are
        ' left as drawn.
        If e.Col = lColTarget And e.Row >= gridTarget.Rows.Fixed Then
            ' The pen uses the cell's displayed back colour, so the segments cover whatever was
            ' drawn at the cell's right edge with the background.
            Dim linePen As New Pen(gridTarget.GetCellRange(e.Row, e.Col).StyleDisplay.BackColor, 1)
            Dim x As Integer, lStep As Integer, y As Integer
            x = CInt(e.Bounds.Right - linePen.Width)
            ' The segment length is a quarter of the cell height. Example: bounds from 0 to 20
            ' give a step of 5, so segments run from 5 to 10 and from 15 to 20, then y reaches 25
            ' and the loop ends.
            lStep = CInt((e.Bounds.Bottom - e.Bounds.Top) / 4)
            y = e.Bounds.Top + lStep
            Do While y < e.Bounds.Bottom
                e.Graphics.DrawLine(linePen, x, y, x, y + lStep)
                y = y + lStep * 2
            Loop
            linePen.Dispose()
        End If
        ' Handled is set for every cell, including untouched ones, because DrawCell has already
        ' drawn them and the grid must not draw them again.
        e.Handled = True
    End Sub

End Module
