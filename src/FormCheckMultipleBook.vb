' Lets the user choose which books and sub-documents to import, based on the header rows in
' PdfStreamHead. CheckMultipleBook reads those rows in order and splits them into books at each
' boundary it detects. It lays them out as a tree in gridLower, with a level-0 row per book and a
' level-1 row per sub-document header. Books whose ReportId equals eUtiwake are then moved to
' gridHead, both grids get check boxes, and CheckError marks checked sub-documents that repeat.
' After cmdOK_Click hides the modal form, the unchecked rows of both grids are encoded into the
' returned string.
Option Strict Off
Option Explicit On
Imports System.IO
Imports C1.Win.C1FlexGrid
Friend Class FormCheckMultipleBook
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copy of the caller's name table, kept so CheckError can build its messages during later grid
    ''' edits. Row 0 holds a document name per ReportId or UserCodeType index, and row 1 holds a
    ''' "prefix,suffix" pair to put around a user code.
    ''' </summary>
    Dim msDocumentName(,) As String

	''' <summary>
	''' Fills both grids and shows the form modally when gridHead has more than one book, then
	''' returns the deselection as a comma-joined list. Each gridHead entry reads
	''' "eUtiwake;startPage.startLine;endPage.endLine" and each gridLower entry reads
	''' "ReportId;UserCode;PageNo". With fewer books no dialog is shown and the result is empty.
	''' </summary>
	Friend Function CheckMultipleBook(ByRef sDocumentName(,) As String) As String
		' Under On Error Resume Next a failing cell access or conversion skips only that
		' statement, so a bad row can leave a partly filled grid instead of stopping the scan.
		On Error Resume Next
		
		Dim sSQL As String
		Dim iPageNo As Integer
		Dim iBookStartPage As Integer
		Dim iBookStartLine As Integer
		Dim i As Integer
		Dim iStartLine As Integer
		Dim lngRow As Integer
		Dim bStartLine As Boolean
		Dim iLastReportId As Integer
		Dim sDeselected As String = ""
		Dim sUsedCodes As String = ""
		Dim iBookCount() As Integer
		Dim lngRowDocName As Integer
		Dim sSplit() As String
		Dim objRange As CellRange
		Dim sUserCodeType As String
		Dim bStartUserCode As Boolean
		Dim iBookEndPage As Integer
		Dim iBookEndLine As Integer
        ' addUserCodeList records, in order, the page of each HEADTOP row, and iArrIndex later
        ' walks it to match pages above 1000.
        Dim iLastUserCode As Integer = -1
        Dim addUserCodeList(1000) As Integer

		_lbl_0.Text = "取り込む" & sDocumentName(0, genumReport.eUtiwake) & "の選択："
		_lbl_1.Text = "上表で選択した" & sDocumentName(0, genumReport.eUtiwake) & "で使用している下位書類の選択： " & _
				"(赤字がなければ、すべて選択しても正常に取り込めます。)"
		
		Call InitGrid()
		
		With gridLower
			.BeginUpdate()
			
			'記憶用に書式を複製
			msDocumentName = sDocumentName.Clone
			' iBookCount is indexed by ReportId, so every ReportId in the table must lie within
			' the second bound of sDocumentName.
			ReDim iBookCount(UBound(sDocumentName, 2))
			
			' The boundary tests rely on this order: rows of one report arrive together, sorted by
			' page, and within a page by ReportNo then LineNo.
			sSQL = "SELECT * FROM PdfStreamHead " & _
					"WHERE PageNo>=0 " & _
					"ORDER BY ReportId,PageNo,ReportNo,LineNo;"
			
			Using dtHead As DataTable = gclsDbWork.DataTable(sSQL)
				If Not dtHead Is Nothing AndAlso dtHead.Rows.Count > 0 Then
					' iBookStartPage starts at -1 so the first boundary only records where the
					' first book begins. lngRowDocName is the row at which the pending book's
					' level-0 row will later be inserted, above its sub-document rows.
					iBookStartPage = -1
					iLastReportId = 0
					lngRowDocName = .Rows.Fixed
					iLastUserCode = -1
					bStartUserCode = False
					Dim addUserCodeIndex As Integer = 0
					Dim iArrIndex As Integer = 0

					For lngRow = 0 To dtHead.Rows.Count - 1
						iPageNo = dtHead.Rows(lngRow).Item("PageNo")
						' A HEADEND on the previous row carries over through bStartUserCode, so
						' the row after a document end opens a new book.
						bStartLine = bStartUserCode
						bStartUserCode = False

						If dtHead.Rows(lngRow).Item("ReportId") <> iLastReportId Then bStartLine = True

						Select Case ThatsNullNum(dtHead.Rows(lngRow).Item("BodyDelimiter"))
							Case glBODYDELIMITER_HEADTOP
								'書類開始
								bStartLine = True
								' Example: HEADTOP rows on pages 1, 6 and 11 leave the list as 1,
								' 6, 11, and later pages 1001, 1006 and 1011 each match the entry
								' at iArrIndex in turn.
								If addUserCodeList(0) = 0 Then
									'データ格納無ければ、とりあえず追加
									addUserCodeList(0) = iPageNo
								Else
									'追加して次のユーザーコード追加に備える
									addUserCodeIndex += 1
									addUserCodeList(addUserCodeIndex) = iPageNo
								End If

							Case glBODYDELIMITER_HEADEND
								'書類終了
								bStartUserCode = True
						End Select

						' A header row whose UserCode is lower than the last sub-document code of
						' the current book means the numbering restarted, so a new book begins.
						' iLastUserCode is reset to -1 at each boundary, so the first header of a
						' book does not match when its code is zero or more.
						If dtHead.Rows(lngRow).Item("LineNo") = 0 _
								And dtHead.Rows(lngRow).Item("UserCode") < iLastUserCode Then
							bStartLine = True
						End If

						'1000以降 ＋1000＋iPageNoは、使ったブックのPageNoに1000を加えたもの
						If iPageNo > 1000 And (iPageNo - 1000) = addUserCodeList(iArrIndex) Then
							bStartLine = True
							iArrIndex += 1
						End If

						' On a boundary the pending book is closed first, using the previous
						' book's values, and only then are the start values replaced with the
						' current row.
						If bStartLine Then
							If iBookStartPage > 0 Then
								iBookCount(iLastReportId) = iBookCount(iLastReportId) + 1
								' AddItem at lngRowDocName inserts the book row above the
								' sub-document rows already added for it, so the book row becomes
								' the parent node of the level-1 rows that follow.
								.AddItem("", lngRowDocName)
								If iBookStartPage < 1000 Then
									' iBookEndPage holds the page of the last row read. Example:
									' start 3 and last 7 give "P.3 ～ P.7"; start 1005 and last
									' 1009 give "P.5 ～ P.9".
									.Item(lngRowDocName, 1) = "P." & iBookStartPage & _
											IIf(iBookStartPage = iBookEndPage, _
												"", " ～ P." & iBookEndPage)
								Else
									.Item(lngRowDocName, 1) = "P." & iBookStartPage - 1000 & _
											IIf(iBookStartPage = iBookEndPage, _
												"", " ～ P." & iBookEndPage - 1000)
								End If

								' Books are numbered per report. For example, the second book of
								' ReportId 3 reads sDocumentName(0, 3) followed by " - 2つ目".
								.Item(lngRowDocName, 2) = sDocumentName(0, iLastReportId) & _
										" - " & iBookCount(iLastReportId) & "つ目"
								.Item(lngRowDocName, 3) = ""
								' Column 4 receives the "type-code|" pairs collected from the
								' book's non-header lines. The list is cleared right after, so the
								' next book starts empty.
								.Item(lngRowDocName, 4) = sUsedCodes
								.Item(lngRowDocName, 6) = iLastReportId 'ReportId
								.Item(lngRowDocName, 7) = "" 'UserCode
								.Item(lngRowDocName, 8) = iBookStartPage 'PageNo
								.Item(lngRowDocName, 9) = iStartLine 'Lineno
								sUsedCodes = ""

								' UserData holds the ReportId as text, and this is how the
								' eUtiwake books are found and moved to gridHead below.
								.Rows(lngRowDocName).UserData = ThatsNull(iLastReportId)
								SetGridBackColorOLE(gridLower, lngRowDocName, 0, lngRowDocName, 3, 16699859)
								.Rows(lngRowDocName).IsNode = True
								.Rows(lngRowDocName).Node.Level = 0
							End If
							iBookStartPage = dtHead.Rows(lngRow).Item("PageNo")
							iLastReportId = dtHead.Rows(lngRow).Item("ReportId")
							iStartLine = dtHead.Rows(lngRow).Item("LineNo")
							' The next book row will be inserted at the current end of the grid,
							' in front of the sub-document rows this book is about to add.
							lngRowDocName = .Rows.Count
							iLastUserCode = -1
						End If

						If dtHead.Rows(lngRow).Item("UserCodeType") > 0 Then
							' Only the LineNo 0 row of a sub-document makes a level-1 row; its
							' later lines feed the used-code lists instead.
							If dtHead.Rows(lngRow).Item("LineNo") = 0 Then
								.Rows.Count = .Rows.Count + 1
								' ReDim Preserve makes exactly two items, so a format with no
								' comma gives an empty suffix. Example: a format "No.,号" with
								' UserCode 12 gives "No.12号".
								sSplit = Split(sDocumentName(1, dtHead.Rows(lngRow).Item("UserCodeType")), ",")
								ReDim Preserve sSplit(1)
								sUserCodeType = sSplit(0) & dtHead.Rows(lngRow).Item("UserCode") & sSplit(1)

								' Pages above 1000 are shown with 1000 taken off, the same way as
								' in the book labels.
								If iPageNo < 1000 Then
									objRange = .GetCellRange(.Rows.Count - 1, 1, .Rows.Count - 1, 3)
									objRange.Clip = "P." & iPageNo & "　" & sUserCodeType & "　" & _
											ThatsNull(dtHead.Rows(lngRow).Item("hName")) & "　" & _
											ThatsNull(dtHead.Rows(lngRow).Item("hStand"))
								Else
									objRange = .GetCellRange(.Rows.Count - 1, 1, .Rows.Count - 1, 3)
									objRange.Clip = "P." & iPageNo - 1000 & "　" & sUserCodeType & "　" & _
											ThatsNull(dtHead.Rows(lngRow).Item("hName")) & "　" & _
											ThatsNull(dtHead.Rows(lngRow).Item("hStand"))
								End If
								.Item(.Rows.Count - 1, 6) = dtHead.Rows(lngRow).Item("ReportId") ' ReportId
								.Item(.Rows.Count - 1, 7) = dtHead.Rows(lngRow).Item("UserCode") ' UserCode
								.Item(.Rows.Count - 1, 8) = iPageNo
								' The text is clipped across columns 1 to 3 and the row allows
								' merging, so under the grid's free merging the entry spans those
								' columns.
								.Rows(.Rows.Count - 1).AllowMerging = True
								.Rows(.Rows.Count - 1).IsNode = True
								.Rows(.Rows.Count - 1).Node.Level = 1
								' The key "|type-code|" is what CheckError compares to find the
								' same sub-document checked twice.
								.Rows(.Rows.Count - 1).UserData = _
										"|" & dtHead.Rows(lngRow).Item("UserCodeType") & "-" & _
										dtHead.Rows(lngRow).Item("UserCode") & "|"
								iLastUserCode = dtHead.Rows(lngRow).Item("UserCode")
							Else
								' Lines other than 0 add their pair to the book's list. When the
								' last grid row is a sub-document row, the pair also goes into
								' that row's column 4.
								sUsedCodes = sUsedCodes & dtHead.Rows(lngRow).Item("UserCodeType") & "-" & _
										dtHead.Rows(lngRow).Item("UserCode") & "|"
								If .Rows(.Rows.Count - 1).IsNode Then
									If .Rows(.Rows.Count - 1).Node.Level = 1 Then
										.Item(.Rows.Count - 1, 4) = .Item(.Rows.Count - 1, 4) & _
												dtHead.Rows(lngRow).Item("UserCodeType") & "-" & dtHead.Rows(lngRow).Item("UserCode") & "|"
									End If
								End If
							End If
						End If
						' iBookEndPage trails by one row, so when a boundary is handled it still
						' holds the last page of the book being closed.
						iBookEndPage = iPageNo
					Next

					' The last book has no following boundary, so it is closed here with the same
					' steps as inside the loop.
					If iBookStartPage > 0 Then
						.AddItem("", lngRowDocName)
						iBookCount(iLastReportId) = iBookCount(iLastReportId) + 1
						If iBookStartPage < 1000 Then
							.Item(lngRowDocName, 1) = "P." & iBookStartPage & _
									IIf(iBookStartPage = iBookEndPage, _
										"", " ～ P." & iBookEndPage)
						Else
							.Item(lngRowDocName, 1) = "P." & iBookStartPage - 1000 & _
									IIf(iBookStartPage = iBookEndPage, _
										"", " ～ P." & iBookEndPage - 1000)
						End If
						.Item(lngRowDocName, 2) = sDocumentName(0, iLastReportId) & _
								" - " & iBookCount(iLastReportId) & "つ目"
						.Item(lngRowDocName, 3) = ""
						.Item(lngRowDocName, 4) = sUsedCodes
						.Item(lngRowDocName, 6) = iLastReportId 'ReportId
						.Item(lngRowDocName, 7) = "" 'UserCode
						.Item(lngRowDocName, 8) = iBookStartPage 'PageNo

						.Item(lngRowDocName, 9) = iStartLine 'LineNo

						sUsedCodes = ""
						.Rows(lngRowDocName).UserData = ThatsNull(iLastReportId)

						SetGridBackColorOLE(gridLower, lngRowDocName, 0, lngRowDocName, 3, 16699859)

						.Rows(lngRowDocName).IsNode = True
						.Rows(lngRowDocName).Node.Level = 0
					End If
				End If
			End Using
			
			If .Nodes.Length > 0 Then .Nodes(0).Expanded = True
			
			' Columns 0 to 2 are sized to their content, and column 1 is then capped at a third of
			' the visible width. gridHead copies these widths so the two grids line up.
			.AutoSizeCols(0, 2, 2)
			
			'解析結果の列幅が大きすぎるかどうか
			If .Cols(1).Width > .ClientSize.Width / 3 Then
				'解析結果がだいぶ大きいので列幅を狭める
				.Cols(1).Width = .ClientSize.Width / 3
			End If
			
			For i = 0 To .Cols.Count - 1
				gridHead.Cols(i).Width = .Cols(i).Width
			Next 
			
			' Rows whose UserData equals the eUtiwake value are copied cell by cell into gridHead
			' and then removed. The search restarts from row 0 after each removal until it returns
			' -1.
			lngRow = FindRowUserData(gridLower, CStr(genumReport.eUtiwake), 0, True, True, False)
			Do While lngRow > -1
				gridHead.Rows.Count = gridHead.Rows.Count + 1
				For i = 0 To .Cols.Count - 1
					gridHead.Item(gridHead.Rows.Count - 1, i) = .Item(lngRow, i)
				Next 
				.RemoveItem(lngRow)
				lngRow = FindRowUserData(gridLower, CStr(genumReport.eUtiwake), 0, True, True, False)
			Loop 
			
			' Check boxes are set only when there is more than one row past the fixed rows. Lower
			' rows start checked and gridHead books start unchecked, so the user has to choose at
			' least one book.
			If .Rows.Count - 1 > .Rows.Fixed Then
				objRange = .GetCellRange(.Rows.Fixed, 0, .Rows.Count - 1, 0)
				objRange.Checkbox = CheckEnum.Checked 'C1
                objRange.StyleNew.ImageAlign = ImageAlignEnum.CenterCenter
            End If
			
			If gridHead.Rows.Count - 1 > gridHead.Rows.Fixed Then
				objRange = gridHead.GetCellRange(gridHead.Rows.Fixed, 0, gridHead.Rows.Count - 1, 0)
				objRange.Checkbox = CheckEnum.Unchecked 'C1
                objRange.StyleNew.ImageAlign = ImageAlignEnum.CenterCenter
            End If
			
			' CheckError runs before the dialog, so duplicates among the default all-checked rows
			' are already shown in red.
			CheckError()
			
			.EndUpdate()
		End With
		
		If gridHead.Rows.Count - 1 > gridHead.Rows.Fixed Then
			'ダイアログ表示をしない設定であればそのままOK
			'デバッグ用
			If Not gbDebugMultiBookAutoSelect OrElse Not DebugMultiBookAutoSelect() Then
				Call Me.ShowDialog(gfrmParent)
			End If
			
			With gridHead
				For i = .Rows.Fixed To .Rows.Count - 1
					If .GetCellCheck(i, 0) = CheckEnum.Unchecked Then
						iBookStartPage = ThatsNullNum(.Item(i, 8))
						iBookStartLine = ThatsNullNum(.Item(i, 9))
						If i + 1 <= .Rows.Count - 1 Then
							If ThatsNullNum(.Item(i + 1, 9)) - 1 < 1 Then
								iBookEndPage = ThatsNullNum(.Item(i + 1, 8)) - 1
								iBookEndLine = 10000
							Else
								iBookEndPage = ThatsNullNum(.Item(i + 1, 8))
								iBookEndLine = ThatsNullNum(.Item(i + 1, 9)) - 1
							End If
						Else
							iBookEndPage = 9999
							iBookEndLine = 10000
						End If
						
						sDeselected = sDeselected & "," & genumReport.eUtiwake & ";" & iBookStartPage & "." & iBookStartLine & ";" & iBookEndPage & "." & iBookEndLine
					End If
				Next
			End With
			'解析する書類番
			With gridLower
				For i = .Rows.Fixed To .Rows.Count - 1
					' Sub-document rows carry a UserCode in column 7 and book rows an empty one;
					' only rows whose value there is above 0 are listed.
					If ThatsNullNum(.Item(i, 7)) > 0 Then
						If .GetCellCheck(i, 0) = CheckEnum.Unchecked Then
							sDeselected = sDeselected & "," & .Item(i, 6) & ";" & .Item(i, 7) & ";" & .Item(i, 8)
						End If
					End If
				Next
			End With

			' Drops the leading comma added by the first entry.
			If Len(sDeselected) > 0 Then sDeselected = Mid(sDeselected, 2)
		End If

        Return sDeselected
    End Function

    '----------------------------------------------------------

    '    OK

    '----------------------------------------------------------
    Private Sub cmdOK_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles cmdOK.Click
        On Error Resume Next

        Dim i As Integer

        ' The form closes only when at least one gridHead book is checked. If none is, the loop
        ' ends with i past the last row and the user is asked to choose.
        With gridHead
            For i = .Rows.Fixed To .Rows.Count - 1
                If .GetCellCheck(i, 0) = CheckEnum.Checked Then
                    Exit For
                End If
            Next
            If i > .Rows.Count - 1 Then
                MsgBox("取り込む内訳書を上表から選択してください", MsgBoxStyle.OkOnly, "確認メッセージ")
                Exit Sub
            End If
        End With
        With gridLower
            For i = .Rows.Fixed To .Rows.Count - 1
                If .GetCellCheck(i, 0) = CheckEnum.Checked Then
                    ' CheckError paints column 3 red on a book whose checked sub-documents clash,
                    ' so a checked red row means a duplicate would be imported.
                    If .GetCellRange(i, 3).StyleDisplay.ForeColor = System.Drawing.Color.Red Then
                        Select Case MsgBox("取り込む書類の書類番号が重複しています。" & vbCrLf & "片方の情報しか取り込むことができませんが、処理を続けてよろしいですか？", _
                                MsgBoxStyle.YesNo, "確認メッセージ")
                            ' Yes ends the scan and closes the form; No returns and leaves the
                            ' dialog open for changes.
                            Case MsgBoxResult.Yes
                                Exit For

                            Case MsgBoxResult.No
                                Exit Sub

                        End Select
                    End If
                End If
            Next
        End With

        ' Hiding ends the modal ShowDialog in CheckMultipleBook, which then reads the check boxes
        ' of both grids.
        Call Me.Hide()

        If Err.Number Then Err.Clear()
        Exit Sub
    End Sub

    Private Sub cmdOpenXlsViewer_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles cmdOpenXlsViewer.Click

        ' Dir returns an empty string for a missing file, so the file is opened with its
        ' associated program only if it exists. A start failure shows the error number.
        If Len(Dir(gsXlsFileNames(0))) > 0 Then
            Dim proc As New Process

            Try
                '指定されたプロセスを開始 (プロセス ファイル名は PATH で)
                proc.StartInfo.FileName = gsXlsFileNames(0)
                '動詞, String 型, 既定値 "" (空の文字列)
                proc.StartInfo.Verb = "Open"
                'ウィンドウの表示形式を指定
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Normal

                '関連付けられているアプリケーションでファイルを開く
                proc.Start()
                proc.Close()
            Catch
                MsgBox("文書の表示に失敗しました。" & vbCrLf & vbCrLf & "エラー№" & Err.Number, MsgBoxStyle.OkOnly, "確認メッセージ")

                Err.Clear()
            Finally
                proc.Dispose()
            End Try
        End If

        ' Whether or not a process was started, any process whose main window title contains both
        ' "Excel" and the file name is brought to the front. Errors in this scan are discarded.
        Try
            'ウィンドウタイトルにこの文字列が含まれているものを検索する
            Dim sSearch As String = "Excel"
            Dim sFileName As String = Path.GetFileName(gsXlsFileNames(0))

            'すべてのプロセスを列挙する
            Dim p As Process
            For Each p In Process.GetProcesses()
                'p.MainWindowTitleを取得
                If p.MainWindowTitle.IndexOf(sSearch) > -1 Then
                    If p.MainWindowTitle.IndexOf(sFileName) > -1 Then
                        AppActivate(p.Id)
                    End If
                End If
            Next p
        Catch
        Finally
            Err.Clear()
        End Try
    End Sub

    '----------------------------------------------------------

    '    実行項目一覧のクリック時

    '----------------------------------------------------------
    Private Sub gridLower_AfterEdit(eventSender As System.Object, eventArgs As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridLower.AfterEdit
        On Error Resume Next

        Dim lngRow As Integer
        Dim i As Integer
        Dim iCheck As Integer
        Dim objRange As CellRange

        With gridLower
            ' A book row pushes its new check state to each level-1 row below it, stopping at the
            ' next book row.
            If .Rows(eventArgs.Row).Node.Level = 0 Then
                iCheck = .GetCellCheck(eventArgs.Row, 0)
                For i = eventArgs.Row + 1 To .Rows.Count - 1
                    Select Case .Rows(i).Node.Level
                        Case 1
                            objRange = .GetCellRange(i, 0)
                            objRange.Checkbox = iCheck
                        Case 0
                            Exit For
                    End Select
                Next

            Else
                ' A sub-document row recomputes its book's state. The book becomes Checked or
                ' Unchecked when all its sub-documents agree, and Grayed when they differ.
                For i = eventArgs.Row - 1 To .Rows.Fixed Step -1
                    ' If no book row is found above, lngRow keeps its default of 0.
                    If .Rows(i).Node.Level = 0 Then
                        lngRow = i
                        Exit For
                    End If
                Next
                ' -1 means no sub-document has been read yet, so the first one sets the starting
                ' state.
                iCheck = -1
                For i = lngRow + 1 To .Rows.Count - 1
                    Select Case .Rows(i).Node.Level
                        Case 1
                            Select Case iCheck
                                Case -1
                                    iCheck = .GetCellCheck(i, 0)
                                Case CheckEnum.Unchecked
                                    If .GetCellCheck(i, 0) = CheckEnum.Checked Then
                                        iCheck = CheckEnum.Grayed
                                        Exit For
                                    End If
                                Case CheckEnum.Checked
                                    If .GetCellCheck(i, 0) = CheckEnum.Unchecked Then
                                        iCheck = CheckEnum.Grayed
                                        Exit For
                                    End If
                            End Select
                        Case 0
                            Exit For
                    End Select
                Next
                objRange = .GetCellRange(lngRow, 0)
                objRange.Checkbox = iCheck
            End If
        End With

        ' CheckError is rerun after every edit because changing one box can create or clear
        ' duplicates elsewhere. RowColChange then reapplies the column 0 editing rule.
        Call CheckError()
        Call gridLower_RowColChange(gridLower, New System.EventArgs())

        If Err.Number Then Err.Clear()
        Exit Sub
    End Sub

    Private Sub gridLower_Enter(sender As Object, e As EventArgs) Handles gridLower.Enter

        On Error Resume Next

        Call gridLower_RowColChange(gridLower, New System.EventArgs())

        If Err.Number Then Err.Clear()
        Exit Sub
    End Sub

    Private Sub gridLower_RowColChange(sender As Object, e As EventArgs) Handles gridLower.RowColChange

        On Error Resume Next

        With gridLower
            ' Editing is allowed only while the cursor is in column 0, so only the check boxes can
            ' be changed.
            .AllowEditing = (.Col = 0)
        End With

        If Err.Number Then Err.Clear()
        Exit Sub
    End Sub


    Private Sub gridHead_AfterEdit(eventSender As System.Object, eventArgs As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridHead.AfterEdit

        On Error Resume Next

        ' gridHead rows are plain rows with no tree levels, so an edit there only reapplies the
        ' column 0 editing rule.
        Call gridHead_RowColChange(gridHead, New System.EventArgs())

        If Err.Number Then Err.Clear()
        Exit Sub
    End Sub

    Private Sub gridHead_Enter(sender As Object, e As EventArgs) Handles gridHead.Enter

        On Error Resume Next

        Call gridHead_RowColChange(gridHead, New System.EventArgs())

        If Err.Number Then Err.Clear()
        Exit Sub
    End Sub

    Private Sub gridHead_RowColChange(sender As Object, e As EventArgs) Handles gridHead.RowColChange

        On Error Resume Next
        With gridHead
            .AllowEditing = (.Col = 0)
        End With

        If Err.Number Then Err.Clear()
        Exit Sub
    End Sub

    '----------------------------------------------------------

    '    UserDataの重複をチェックする。
    '   摘要の列に値を設定する

    '----------------------------------------------------------
    Private Sub CheckError()
        Dim i As Integer
        Dim k As Integer
        Dim lngRow As Integer
        Dim sTemp As String
        Dim sSplit() As String
        Dim sSplit2() As String
        Dim sSplit3() As String
        Dim objRange As CellRange

        ' Recomputes every duplicate mark from scratch. The colors of columns 1 to 3 and the text
        ' of column 5 are reset, and then each checked sub-document is compared by UserData with
        ' every other row.
        With gridLower

            If .Rows.Count - 1 > .Rows.Fixed Then
                SetGridForeColor(gridLower, .Rows.Fixed, 1, .Rows.Count - 1, 3, .Styles.Normal.ForeColor)

                objRange = .GetCellRange(.Rows.Fixed, 5, .Rows.Count - 1, 5)
                objRange.Clip = ""

                For i = .Rows.Fixed To .Rows.Count - 1
                    ' k tracks the book row that owns the rows that follow, so clashes are
                    ' collected on their parent book.
                    If .Rows(i).Node.Level = 0 Then
                        .Item(i, 3) = ""
                        k = i
                    ElseIf .GetCellCheck(i, 0) = CheckEnum.Checked Then
                        sTemp = .Rows(i).UserData
                        lngRow = 0
                        Do
                            ' The search resumes one row after each hit and passes over the row
                            ' itself and any unchecked match. It stops at the first other checked
                            ' match, or at -1 when there is none.
                            lngRow = FindRowUserData(gridLower, sTemp, lngRow, True, True, False)
                            If lngRow = -1 Then Exit Do
                            If lngRow = i Then
                            ElseIf .GetCellCheck(lngRow, 0) <> CheckEnum.Checked Then
                            Else
                                Exit Do
                            End If
                            lngRow = lngRow + 1
                        Loop
                        ' A result of -1 means no clash; any row that was found is at least
                        ' Rows.Fixed.
                        If lngRow >= .Rows.Fixed Then
                            SetGridForeColor(gridLower, i, 1, System.Drawing.Color.Red)
                            ' Each clash appends ", |type-code|" to the book's column 5; two
                            ' clashes give ", |2-15|, |2-18|".
                            .Item(k, 5) = .Item(k, 5) & ", " & sTemp
                        End If
                    End If
                Next

                For i = .Rows.Fixed To .Rows.Count - 1
                    If Len(.Item(i, 5)) > 0 Then
                        ' Splitting on commas leaves an empty first item, so sSplit(1) is the
                        ' first clash and UBound(sSplit) is the number of entries. With ", |2-15|,
                        ' |2-18|" the message names code 15 of type 2 and a count of 2.
                        sSplit = Split(.Item(i, 5), ",")
                        sSplit2 = Split(Replace(sSplit(1), "|", ""), "-")
                        ReDim Preserve sSplit2(1)
                        sSplit3 = Split(msDocumentName(1, CInt(sSplit2(0))), ",")
                        ReDim Preserve sSplit3(1)
                        ' The type index selects both the prefix and suffix pair from row 1 and
                        ' the document name from row 0 of msDocumentName.
                        .Item(i, 3) = sSplit3(0) & sSplit2(1) & sSplit3(1) & _
                                "など、" & UBound(sSplit) & "個の" & msDocumentName(0, CInt(sSplit2(0))) & "が重複しています。"
                        SetGridForeColor(gridLower, i, 3, System.Drawing.Color.Red)
                    End If
                Next
            End If
        End With
    End Sub

    '----------------------------------------------------------

    '    グリッドの初期設定

    '----------------------------------------------------------
    Private Sub InitGrid()
        On Error Resume Next

        Dim i As Integer
        Dim grid As C1FlexGrid

        ' Both grids get the same ten-column layout, so rows can be copied cell by cell from
        ' gridLower to gridHead.
        For i = 0 To 1
            grid = If(i = 0, gridLower, gridHead)
            With grid
                .Rows.Count = .Rows.Fixed

                .Cols.Count = 10

                .Item(0, 0) = "選択"
                .Item(0, 1) = "ページ番号"
                .Item(0, 2) = "書類名"
                .Item(0, 3) = "摘要"
                .Item(0, 4) = "使用しているデータ"
                .Item(0, 5) = "エラー値"
                .Item(0, 6) = "ReportID"
                .Item(0, 7) = "UserCode"
                .Item(0, 8) = "PageNo"
                .Item(0, 9) = "LineNo"

                .Cols(0).Width = 500
                .Cols(1).Width = 1500
                .Cols(2).Width = 1500
                ' Columns 4 to 9 are hidden data columns holding used codes, clash list, ReportId,
                ' UserCode, PageNo and LineNo, which the selection code reads back.
                .Cols(4).Width = 0
                .Cols(5).Width = 0

                .Cols(6).Width = 0
                .Cols(7).Width = 0
                .Cols(8).Width = 0
                .Cols(9).Width = 0

                .Cols(4).Visible = False
                .Cols(5).Visible = False

                .Cols(6).Visible = False
                .Cols(7).Visible = False
                .Cols(8).Visible = False
                .Cols(9).Visible = False
                Call SetGridAllColTextAlignFixed(.Cols, C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter)


                'データの表示
                .AllowMerging = AllowMergingEnum.Free
                ' The tree is drawn in column 1, the page column, and free merging lets
                ' sub-document rows span columns 1 to 3.
                .Tree.Style = TreeStyleFlags.SimpleLeaf
                .Tree.Column = 1
            End With
        Next

        If Err.Number Then Err.Clear()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Reads a MultiBook section from an INI file named after the original file and placed beside
    ''' it. The Checked and Unchecked keys hold names separated by ";", each matched in full and
    ''' case-sensitively against column 2 of both grids, such as a label ending in " - 1つ目". Each
    ''' match is set, and its AfterEdit handler is called so book and sub-document states stay in
    ''' step.
    ''' </summary>
    Private Function DebugMultiBookAutoSelect() As Boolean
        On Error Resume Next
        Dim sFileName As String
        Dim AutoStart As Boolean
        Dim sList() As String
        Dim i As Integer
        Dim lngRow As Integer
        Dim objRange As CellRange

        '調整用にプロジェクトのPDFファイルと同じフォルダにINIファイルを作成
        sFileName = CheckFileNameLength(Path.GetDirectoryName(gsXlsFileNameOriginal) _
                & "\" & Path.GetFileNameWithoutExtension(gsXlsFileNameOriginal) & ".ini")

        If File.Exists(sFileName) Then
            AutoStart = UCase(GetIniStr(sFileName, "MultiBook", "AutoStart")) = "TRUE"

            '全てオフにしてからチェックをつける。
            sList = Split(GetIniStr(sFileName, "MultiBook", "Checked"), ";")
            For i = 0 To UBound(sList)
                If Len(sList(i)) > 0 Then
                    lngRow = gridHead.FindRow(sList(i), 0, 2, True, True, False)
                    If lngRow > -1 Then
                        objRange = gridHead.GetCellRange(lngRow, 0)
                        objRange.Checkbox = CheckEnum.Checked
                        Call gridHead_AfterEdit(gridHead, New C1.Win.C1FlexGrid.RowColEventArgs(lngRow, 0))
                    End If
                    lngRow = gridLower.FindRow(sList(i), 0, 2, True, True, False)
                    If lngRow > -1 Then
                        objRange = gridLower.GetCellRange(lngRow, 0)
                        objRange.Checkbox = CheckEnum.Checked
                        Call gridLower_AfterEdit(gridLower, New C1.Win.C1FlexGrid.RowColEventArgs(lngRow, 0))
                    End If
                End If
            Next
            ' Unchecked is applied after Checked, so a name found in both lists ends up unchecked.
            sList = Split(GetIniStr(sFileName, "MultiBook", "Unchecked"), ";")
            For i = 0 To UBound(sList)
                If Len(sList(i)) > 0 Then
                    lngRow = gridHead.FindRow(sList(i), 0, 2, True, True, False)
                    If lngRow > -1 Then
                        objRange = gridHead.GetCellRange(lngRow, 0)
                        objRange.Checkbox = CheckEnum.Unchecked
                        Call gridHead_AfterEdit(gridHead, New C1.Win.C1FlexGrid.RowColEventArgs(lngRow, 0))
                    End If
                    lngRow = gridLower.FindRow(sList(i), 0, 2, True, True, False)
                    If lngRow > -1 Then
                        objRange = gridLower.GetCellRange(lngRow, 0)
                        objRange.Checkbox = CheckEnum.Unchecked
                        Call gridLower_AfterEdit(gridLower, New C1.Win.C1FlexGrid.RowColEventArgs(lngRow, 0))
                    End If
                End If
            Next
        End If

        ' Without the INI file AutoStart stays False, and the dialog is shown.
        DebugMultiBookAutoSelect = AutoStart

        If Err.Number Then Err.Clear()
        Exit Function

    End Function

End Class
