' Reads one worksheet of an estimate workbook in fixed 43-row pages and writes its breakdown lines
' and cost-table lines into the work database through SaveDBLineData. XlsToMdb runs the breakdown
' pass and then the cost-table pass over the same sheet, and both update the progress display in
' gclsXls. XlsToMdbInitType writes a PdfStreamHead row for the cost-table report with ReportNo -1.
' The cost-table pass starts numbering after the highest ReportNo it finds. Each line is built in
' a 41-slot string array whose slot positions are what SaveDBLineData receives, and any cost-table
' reference found is turned into a numeric key in slot 33.
Option Strict Off
Option Explicit On


Public Class EstimateSheetImporter

	''' <summary>
	''' Counts calls to XlsToMdb on this instance; it is only incremented in the code here.
	''' </summary>
	Dim mlCalcSheetCount As Integer = 0
	
	''' <summary>
	''' Gives the caller a one-element array holding an empty string.
	''' </summary>
	Public Sub GetFileNames(ByRef sFileNames() As String)
		On Error Resume Next
		
		ReDim sFileNames(0)
		sFileNames(0) = ""
	End Sub
	
	''' <summary>
	''' Gives the caller a single sheet name, the one expected as sSheetName in XlsToMdb.
	''' </summary>
	Public Sub GetSheetNames(ByRef sSheetNames() As String)
		On Error Resume Next
		
		ReDim sSheetNames(0)
		sSheetNames(0) = "金抜設計書"
	End Sub
	
	''' <summary>
	''' The array is not resized here, so the caller must supply at least two rows and the
	''' genumReport columns; with On Error Resume Next, any assignment outside the bounds is skipped
	''' instead of raising. The row-1 cost-table name is the same text that XlsToMdbInitType stores
	''' as hName.
	''' </summary>
	Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
		On Error Resume Next
		
		sDocumentNames(0, genumReport.eUtiwake) = "内訳書"
		sDocumentNames(0, genumReport.eDaika1) = "代価表"
		sDocumentNames(1, genumReport.eDaika1) = "第,号代価表"
	
	End Sub
	
	''' <summary>
	''' Adds one header row for the cost-table report with ReportNo, LineNo and PageNo all -1,
	''' before any sheet is read. XlsToMdbDaika later takes MAX(ReportNo) for this report, so with
	''' only this row the maximum is -1, and numbering restarts at 0.
	''' </summary>
	Public Function XlsToMdbInitType() As Integer
		On Error Resume Next
		
		gclsDbWork.AddNew("PdfStreamHead")
		gclsDbWork.AddData("ReportId", genumReport.eDaika1)
		gclsDbWork.AddData("ReportNo", -1)
		gclsDbWork.AddData("LineNo", -1)
		gclsDbWork.AddData("PageNo", -1)
		gclsDbWork.AddData("Level3", "UserCodeFormat")
		gclsDbWork.AddData("hName", "第,号代価表")
		gclsDbWork.AddUpdate()
		
	End Function
	
	''' <summary>
	''' lMsgStart and lMsgEnd give both passes the full 0 to 100 progress range, so the bar runs
	''' through once per pass. The function's result is whatever the second assignment stores, the
	''' error number from the cost-table pass.
	''' </summary>
	Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String) As Integer
		On Error Resume Next
		
		Dim lMsgStart As Integer
		Dim lMsgEnd As Integer
		
		lMsgStart = 0
		lMsgEnd = 100
		
		'0425Xlsブック全体の進捗バー
		mlCalcSheetCount = mlCalcSheetCount + 1

        XlsToMdb = XlsToMdbUtiwake(xlsBook, sSheetName, "内訳書を読込中...", "3/4", lMsgStart, lMsgEnd)
        XlsToMdb = XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStart, lMsgEnd)  '代価表読込
		
        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If
		
	End Function
	
	''' <summary>
	''' Reads the breakdown pages: each 43-row page whose row +2, column 1 holds one of the two cost
	''' headings has up to nine entries, each spanning four sheet rows starting at page row 6. The
	''' pass stops at the first direct-cost marker. The return value is the error number left after
	''' the loop.
	''' </summary>
	Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next
        'Xls Read
        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim lRow As Integer
        Dim lLastRow As Integer
        Const nMaxCol As Short = 40
        Dim sField(nMaxCol) As String
        Dim j As Integer

        Dim lLineNo As Integer
        Dim lPageNo As Integer

        'XlsSheet1シート読込
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            lLastRow = .Rows.Count
            lPageNo = 1
            lLineNo = 1
            lRow = 0

            Dim laststr As String

            Dim bUtiwakeEnd As Boolean
            ' Scaling factor for detail quantities; it keeps its value across entries and pages
            ' until the next level-4 row replaces it.
            Dim dBunshi As Decimal = 1
            bUtiwakeEnd = False

            'Deta Read & Write
            For lRow = 0 To lLastRow Step 43
                '内訳（本工事費・委託費）
                If .Item(lRow + 2, 1).Text = "＊＊本工事費＊＊" Or .Item(lRow + 2, 1).Text = "＊＊委託費＊＊" Then

                    For j = lRow + 6 To lRow + 38 Step 4
                        '内訳配列クリア
                        Array.Clear(sField, 0, sField.Length)
                        sField(18) = "0"
                        sField(19) = "0"
                        sField(26) = ""  '単位
                        sField(27) = "0" '数量
                        sField(28) = "0"
                        sField(29) = "0"
                        sField(30) = "0"
                        sField(31) = "0"
                        sField(32) = "0"
                        sField(33) = "0"
                        sField(34) = "0"

                        laststr = .Item(j, 0).Text

                        '直接工事費・委託費
                        If laststr = "＊直接工事費＊" Or laststr = "＊直接委託費＊" Then
                            bUtiwakeEnd = True
                            Exit For
                        ElseIf IsNumeric(laststr) Then
                            '明細行かチェック
                            Select Case ThatsNullNum(laststr)
                                Case 0
                                Case 1
                                    sField(20) = Trim(Trim(.Item(j, 1).Text & " " & .Item(j + 1, 6).Text) & " " & .Item(j + 2, 6).Text)
                                    sField(26) = "式"
                                    sField(27) = 1
                                Case 2
                                    sField(21) = Trim(Trim(.Item(j, 2).Text & " " & .Item(j + 1, 6).Text) & " " & .Item(j + 2, 6).Text)
                                    sField(26) = "式"
                                    sField(27) = 1
                                Case 3
                                    sField(22) = Trim(Trim(.Item(j, 3).Text & " " & .Item(j + 1, 6).Text) & " " & .Item(j + 2, 6).Text)
                                    sField(26) = "式"
                                    sField(27) = 1
                                Case 4
                                    sField(23) = Trim(Trim(.Item(j, 4).Text & " " & .Item(j + 1, 6).Text) & " " & .Item(j + 2, 6).Text)
                                    sField(26) = "式"
                                    sField(27) = 1

                                    Dim dBunbo As Decimal

                                    ' The level-4 row sets the factor as its quantity divided by
                                    ' the bracketed number two rows down; for example quantity 10
                                    ' with "(5)" gives 2. A denominator of 0 or 1 leaves the
                                    ' factor equal to the quantity itself.
                                    dBunshi = ThatsNullNum(Trim(.Item(j + 3, 22).Text))
                                    dBunbo = ThatsNullNum(Replace(Replace(Trim(.Item(j + 2, 56).Text), "(", ""), ")", ""))

                                    If dBunbo <> 0 And dBunbo <> 1 Then
                                        dBunshi = dBunshi / dBunbo
                                    End If

                                Case 6
                                    sField(24) = .Item(j, 6).Text
                                    sField(25) = .Item(j + 1, 6).Text & vbCrLf & .Item(j + 2, 6).Text
                                    sField(26) = .Item(j + 3, 28).Text
                                    Dim dwSuuryou As Decimal
                                    dwSuuryou = ThatsNullNum(Trim(.Item(j + 3, 22).Text))
                                    ' When the factor is not 1 the quantity is multiplied by it
                                    ' and rounded to 4 decimals; for example 3 with a factor of 2
                                    ' stores 6.
                                    If dBunshi = 1 Then
                                        sField(27) = dwSuuryou
                                    Else
                                        sField(27) = Round(dwSuuryou * dBunshi, 4)
                                    End If
                                    laststr = .Item(j + 3, 51).Text
                                    '遡って内容チェック
                                    If InStr(laststr, "代価表") <> 0 Then
                                        ' The reference text is cut from its second character up
                                        ' to just before "号", then split on "-". Each part adds
                                        ' its value times 1000 raised to its distance from the
                                        ' last part. A letter part counts as its uppercase code
                                        ' minus 65 plus 100, so "A" is 100. Example: "第1-2号" gives
                                        ' "1-2", so 2 + 1×1000 = 1002, and "1-A" gives 1100.
                                        laststr = Mid(laststr, 2, InStr(laststr, "号") - 2)
                                        Dim ary() As String
                                        ary = Split(laststr, "-")
                                        Dim idx As Integer
                                        Dim j2 As Integer
                                        idx = 0
                                        For j2 = UBound(ary) To 0 Step -1
                                            '数字の場合
                                            If IsNumeric(ary(j2)) Then
                                                idx = idx + ThatsNullNum(ary(j2)) * (1000 ^ Math.Abs(j2 - UBound(ary)))
                                            Else
                                                'A~Zの場合 
                                                idx = idx + (Asc(UCase(ary(j2))) - 65 + 100) * (1000 ^ Math.Abs(j2 - UBound(ary)))
                                            End If
                                        Next
                                        sField(33) = idx '代価表(旧)の場合
                                        ' The 6 in slot 34 marks that slot 33 holds a cost-table
                                        ' key.
                                        sField(34) = 6
                                    End If
                            End Select
                            If Len(sField(26)) > 0 Then
                                SaveDBLineData(genumReport.eUtiwake, 0, lLineNo, lPageNo, sField)
                            End If
                        End If
                        ' The line number advances for every entry slot, saved or not, so
                        ' numbering follows sheet position.
                        lLineNo = lLineNo + 1
                    Next


                End If
                If bUtiwakeEnd = True Then
                    '何度も出てこないようにする
                    Exit For
                End If

                lPageNo = lPageNo + 1

                ' Progress is the page start row's share of the sheet scaled into the message
                ' range; for example row 430 of 860 with range 0 to 100 reports 50.
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lLastRow * (lMsgEnd - lMsgStart)) + lMsgStart)
            Next
        End With
        'Resource release
        xlsSheet = Nothing

        XlsToMdbUtiwake = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If

    End Function
    ''' <summary>
    ''' Reads the cost-table pages: a page whose row +2, column 2 contains "代価表" is one page of a
    ''' table, identified by the key built from its "号" reference. A new key starts a new report
    ''' number and saves a header line. Each page's detail rows, three sheet rows apiece, are saved
    ''' until a total or per-unit marker row appears.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next
        'Xls Read
        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim lRow As Integer
        Dim lLastRow As Integer
        Const nMaxCol As Short = 40
        Dim sField(nMaxCol) As String
        Dim j As Integer

        Dim lLineNo As Integer
        Dim lReportNo As Integer
        Dim sDBDaika_hItemNo_old As String
        Dim lPageNo As Integer
        'XlsSheet1シート読込
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            lLastRow = .Rows.Count
            lPageNo = 1
            lLineNo = 1
            lRow = 0
            sDBDaika_hItemNo_old = ""
            '代価表No取得
            lReportNo = gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika1)
            ' If no higher ReportNo exists than the -1 row from XlsToMdbInitType, numbering starts
            ' at 0, so the first table in the sheet becomes report 1.
            If lReportNo = -1 Then lReportNo = 0

            Dim laststr As String
            Dim ary() As String
            Dim idx As Integer
            Dim j2 As Integer
            'Deta Read & Write
            For lRow = 0 To lLastRow Step 43
                '明細行を読み込む
                If InStr(.Item(lRow + 2, 2).Text, "代価表") <> 0 Then
                    ' The header line gets 6 in slot 34, the same marker used for a cost-table
                    ' reference, and its name and description come from fixed cells above the
                    ' table body.
                    Array.Clear(sField, 0, sField.Length)
                    sField(18) = "0"
                    sField(19) = "0"
                    sField(27) = "0" '数量
                    sField(28) = "0"
                    sField(29) = "0"
                    sField(30) = "0"
                    sField(31) = "0"
                    sField(32) = "0"
                    sField(33) = "0"
                    sField(34) = 6

                    sField(24) = .Item(lRow + 1, 15).Text
                    sField(25) = .Item(lRow + 1, 33).Text & vbCrLf & .Item(lRow + 2, 33).Text
                    '数量チェック
                    Dim dwSuuryou_tan As Decimal
                    Dim dwSuuryou_Gokei As Decimal
                    Dim sTanTxt As String
                    Dim sGokeiTxt As String
                    dwSuuryou_tan = 0
                    dwSuuryou_Gokei = 0
                    sTanTxt = ""
                    sGokeiTxt = ""
                    ' The header quantity is chosen from the marker rows: a nonzero total wins,
                    ' then a nonzero per-unit amount, otherwise the unit is "式" with quantity 1.
                    ' The scan stops at the per-unit row, so a total row below it is not read.
                    For j = lRow + 6 To lRow + 39 Step 3
                        If .Item(j + 1, 1).Text = "＊＊＊合計＊＊＊" Then
                            dwSuuryou_Gokei = ThatsNullNum(.Item(j + 1, 19).Text)
                            sGokeiTxt = .Item(j + 1, 25).Text
                        ElseIf .Item(j + 1, 1).Text = "＊＊単位当り＊＊" Then
                            dwSuuryou_tan = ThatsNullNum(.Item(j + 1, 19).Text)
                            sTanTxt = .Item(j + 1, 25).Text
                            Exit For
                        End If
                    Next
                    If dwSuuryou_Gokei <> 0 Then
                        sField(26) = sGokeiTxt
                        sField(27) = dwSuuryou_Gokei
                    ElseIf dwSuuryou_tan <> 0 Then
                        sField(26) = sTanTxt
                        sField(27) = dwSuuryou_tan
                    Else
                        sField(26) = "式"
                        sField(27) = "1"
                    End If
                    ' The table's own key is built from its title in the same way as references in
                    ' the rows, so a row pointing to a table and the table itself both yield the
                    ' same number.
                    laststr = Trim(.Item(lRow + 2, 2).Text)
                    laststr = Mid(laststr, 2, InStr(laststr, "号") - 2)
                    ary = Split(laststr, "-")
                    idx = 0
                    For j2 = UBound(ary) To 0 Step -1
                        '数字の場合
                        If IsNumeric(ary(j2)) Then
                            idx = idx + ThatsNullNum(ary(j2)) * (1000 ^ Math.Abs(j2 - UBound(ary)))
                        Else
                            'A~Zの場合 
                            idx = idx + (Asc(UCase(ary(j2))) - 65 + 100) * (1000 ^ Math.Abs(j2 - UBound(ary)))
                        End If
                    Next
                    sField(33) = idx '代価表(旧)の場合
                    ' A page with the same key as the previous one continues the same table: only
                    ' the page number advances, the line number keeps counting and no header is
                    ' saved again. A different key advances the report number, resets the line
                    ' number to 1 and saves the header with LineNo 0.
                    If sDBDaika_hItemNo_old = sField(33) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        SaveDBLineData(genumReport.eDaika1, lReportNo, 0, lPageNo, sField)
                        sDBDaika_hItemNo_old = sField(33)
                    End If
                    ' The detail scan stops at the first total or per-unit marker, so summary rows
                    ' are never saved as lines.
                    For j = lRow + 6 To lRow + 39 Step 3
                        If .Item(j + 1, 1).Text = "＊＊＊合計＊＊＊" OrElse .Item(j + 1, 1).Text = "＊＊単位当り＊＊" Then
                            Exit For
                        End If
                        '内訳配列クリア
                        Array.Clear(sField, 0, sField.Length)
                        sField(18) = "0"
                        sField(19) = "0"
                        sField(27) = "0" '数量
                        sField(28) = "0"
                        sField(29) = "0"
                        sField(30) = "0"
                        sField(31) = "0"
                        sField(32) = "0"
                        sField(33) = "0"
                        sField(34) = "0"

                        sField(24) = .Item(j, 1).Text
                        sField(25) = .Item(j + 1, 2).Text & vbCrLf & .Item(j + 2, 2).Text
                        sField(26) = Trim(.Item(j + 1, 25).Text)
                        sField(27) = ThatsNullNum(.Item(j + 1, 19).Text)

                        laststr = .Item(j, 50).Text
                        '遡って内容チェック
                        If InStr(laststr, "代価表") <> 0 Then
                            laststr = Mid(laststr, 2, InStr(laststr, "号") - 2)

                            ary = Split(laststr, "-")
                            idx = 0
                            For j2 = UBound(ary) To 0 Step -1
                                '数字の場合
                                If IsNumeric(ary(j2)) Then
                                    idx = idx + ThatsNullNum(ary(j2)) * (1000 ^ Math.Abs(j2 - UBound(ary)))
                                Else
                                    'A~Zの場合 
                                    idx = idx + (Asc(UCase(ary(j2))) - 65 + 100) * (1000 ^ Math.Abs(j2 - UBound(ary)))
                                End If
                            Next
                            sField(33) = idx '代価表(旧)の場合
                            sField(34) = 6
                        End If
                        ' Slot 35 is filled only for cost-table detail rows, from the cell two
                        ' rows down in column 44.
                        sField(35) = .Item(j + 2, 44).Text
                        ' Rows with an empty column-1 name are skipped, but the line number still
                        ' advances for them.
                        If sField(24) <> "" Then
                            SaveDBLineData(genumReport.eDaika1, lReportNo, lLineNo, lPageNo, sField)
                        End If
                        lLineNo = lLineNo + 1
                    Next
                End If
                ' Progress is updated once per 43-row page, whether or not it held a table.
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lLastRow * (lMsgEnd - lMsgStart)) + lMsgStart)
            Next
        End With
        'Resource release
        xlsSheet = Nothing

        ' Any error ignored during the pass is still held in Err at this point, so the caller gets
        ' the last error number, or 0 if none occurred.
        XlsToMdbDaika = Err.Number
        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If

    End Function
    
   
End Class
