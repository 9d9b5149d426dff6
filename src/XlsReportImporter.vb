' Reads sheets of a C1Excel workbook and writes their rows as records in the PdfStreamHead table
' through gclsDbWork, one record per priced item plus heading records. XlsToMdb is called once per
' sheet name: it skips some names, reports progress through gclsXls, and picks one of three
' readers by what the name contains. The readers share a layout pattern: each item fills a 41-slot
' string buffer (ColX), which is written to columns 18 to 39 under ReportId, ReportNo, LineNo and
' PageNo keys. Numbering continues from the MAX values already in the table, so the order of calls
' and the table's prior contents decide the numbers. Errors are absorbed by On Error Resume Next,
' shown with ShowError, and returned as Err.Number.
Option Strict Off
Option Explicit On

''' <summary>
''' Has no fields; all shared state lives in the PdfStreamHead table and in the globals gclsDbWork,
''' gclsXls and gsColName.
''' </summary>
Public Class XlsReportImporter
    ''' <summary>
    ''' Always hands back a one-element array whose only entry is an empty string.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next
        ' ReDim gives three slots; only the first is set to "*", the other two stay Nothing.
        ReDim sSheetNames(2)
        sSheetNames(0) = "*"
    End Sub
    ''' <summary>
    ''' The array is not resized here, so the caller must pass one with at least two rows and a
    ''' column for each genumReport value used. Row 0 is the display name and row 1 is a code
    ''' pattern split at the comma into prefix and suffix, the same strings XlsToMdbInitType stores
    ''' in hName. eUtiwake gets no row 1 entry, and eDaika4 and eDaika5 share a display name, so
    ''' only their row 1 prefix tells them apart.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next
        ' 内訳表
        sDocumentNames(0, genumReport.eUtiwake) = "内訳表"
        ' Ａ代価
        sDocumentNames(0, genumReport.eMeisai) = "Ａ代価"
        sDocumentNames(1, genumReport.eMeisai) = "Ａ,号"
        ' Ｂ代価
        sDocumentNames(0, genumReport.eDaika1) = "Ｂ代価"
        sDocumentNames(1, genumReport.eDaika1) = "Ｂ,号"
        ' Ｃ代価
        sDocumentNames(0, genumReport.eDaika2) = "Ｃ代価"
        sDocumentNames(1, genumReport.eDaika2) = "Ｃ,号"
        ' 特殊単価表
        sDocumentNames(0, genumReport.eDaika3) = "特殊単価表"
        sDocumentNames(1, genumReport.eDaika3) = "特,号"
        ' 施工単価表
        sDocumentNames(0, genumReport.eDaika4) = "施工単価表"
        sDocumentNames(1, genumReport.eDaika4) = "単,号"
        ' 施工単価表
        sDocumentNames(0, genumReport.eDaika5) = "施工単価表"
        sDocumentNames(1, genumReport.eDaika5) = "J,号"
    End Sub
    ''' <summary>
    ''' Adds six setting records, one for each kind that items can reference (eMeisai and eDaika1 to
    ''' eDaika5), each with Level3 "UserCodeFormat". ReportNo, LineNo and PageNo are -1, so when
    ''' only these rows exist a reader's MAX(ReportNo) query returns -1, which its "&lt;= 0" check
    ''' maps to 1. The function never assigns its result, so it returns 0.
    ''' </summary>
    Function XlsToMdbInitType() As Integer
        On Error Resume Next

        ' 好みの設定
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eMeisai)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "Ａ,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika1)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "Ｂ,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika2)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "Ｃ,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika3)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "特,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika4)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "単,号")
        gclsDbWork.AddUpdate()
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika5)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "J,号")
        gclsDbWork.AddUpdate()
    End Function
    Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String) As Integer
        On Error Resume Next
        Dim lSheet As Integer
        Dim lResult As Integer

        ' An empty name returns 0 before any sheet lookup or database write.
        If sSheetName.Length = 0 Then
            XlsToMdb = 0
            Exit Function
        End If
        ' IndexOf > 0 skips names that contain 一覧 at the second character or later.
        If sSheetName.IndexOf("一覧") > 0 Then
            XlsToMdb = 0
            Exit Function
        End If
        ' Linear search by exact name. If nothing matches, lSheet ends equal to Sheets.Count.
        ' lSheet is used only for the progress value and as the readers' PageNo, because each
        ' reader looks the sheet up again by name.
        For lSheet = 0 To xlsBook.Sheets.Count - 1
            If xlsBook.Sheets(lSheet).Name = sSheetName Then
                Exit For
            End If
        Next lSheet

        ' Progress runs from 10 to 90 across the workbook. For example, with 5 sheets and lSheet =
        ' 2 the value is 10 + Int(2 / 4 * 80) = 50.
        gclsXls.ProgressSub(lSheet.ToString + "シート目を読込中...", "", 10 + Int(lSheet / (xlsBook.Sheets.Count - 1) * 80))

        ' The first matching test wins, so a name containing both 本工事費内訳書 and Ａ代価 goes to the
        ' breakdown reader.
        If sSheetName.IndexOf("本工事費内訳書") > -1 Then
            lResult = XlsToMdbUtiwake(xlsBook, sSheetName, lSheet)
        ElseIf sSheetName.IndexOf("Ａ代価") > -1 Then
            lResult = XlsToMdbMeisai(xlsBook, sSheetName, lSheet)
        ElseIf sSheetName.IndexOf("Ｂ代価") > -1 Then
            lResult = XlsToMdbDaika(xlsBook, sSheetName, lSheet, genumReport.eDaika1)
        ElseIf sSheetName.IndexOf("Ｃ代価") > -1 Then
            lResult = XlsToMdbDaika(xlsBook, sSheetName, lSheet, genumReport.eDaika2)
        ElseIf sSheetName.IndexOf("特殊単価表") > -1 Then
            lResult = XlsToMdbDaika(xlsBook, sSheetName, lSheet, genumReport.eDaika3)
        ElseIf sSheetName.IndexOf("施工単価表") > -1 Then
            ' A 施工単価表 name with neither Sxxx nor Jxxx runs no reader, and lResult keeps its
            ' initial 0.
            If sSheetName.IndexOf("Sxxx") > -1 Then
                lResult = XlsToMdbDaika(xlsBook, sSheetName, lSheet, genumReport.eDaika4)
            ElseIf sSheetName.IndexOf("Jxxx") > -1 Then
                lResult = XlsToMdbDaika(xlsBook, sSheetName, lSheet, genumReport.eDaika5)
            End If
        End If
        ' Runs for all six referenced kinds after every sheet that passed the two early exits,
        ' including sheets that matched no reader.
        SetMdbStreamHeadUpperStand(genumReport.eMeisai)
        SetMdbStreamHeadUpperStand(genumReport.eDaika1)
        SetMdbStreamHeadUpperStand(genumReport.eDaika2)
        SetMdbStreamHeadUpperStand(genumReport.eDaika3)
        SetMdbStreamHeadUpperStand(genumReport.eDaika4)
        SetMdbStreamHeadUpperStand(genumReport.eDaika5)

        ' lResult is the chosen reader's Err.Number, so 0 means that reader finished without a
        ' trapped error.
        XlsToMdb = lResult
        If Err.Number <> 0 Then
            ShowError()
        End If
        ' Cleared after reporting, so the caller returns to a clean Err state.
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Reads the breakdown sheet, where each item takes three rows and pages are 40 rows long.
    ''' Every record goes under ReportNo 1, and LineNo continues from the highest eUtiwake LineNo
    ''' already stored.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal lSheetNumber As Integer) As Integer
        On Error Resume Next
        Dim XlsSheet As C1.C1Excel.XLSheet
        Dim lRow As Integer, lRows As Integer, i As Integer, sText As String, lWork As Integer
        Dim ColX(40) As String, bSetFirst As Boolean
        Dim lReportNo As Integer, lLineNo As Integer, lPageNo As Integer

        XlsSheet = xlsBook.Sheets(sSheetName)
        With XlsSheet
            lRows = .Rows.Count
            ' 費目の開始列位置を探す
            lWork = 0
            ' Finds the deepest indentation in column 0 above the 直接工事費計 row, capped at 10. For
            ' example, rows starting with 2 and 6 spaces give lWork = 6.
            For lRow = 0 To lRows - 1
                sText = .Item(lRow, 0).Text
                If InStr(sText, "直接工事費計") > 0 Then Exit For
                ' i = 0 always matches (Space(0) is empty), so lWork is at least 0 whenever any
                ' row is scanned.
                For i = 10 To 0 Step -1
                    If Left(sText, i) = Space(i) Then
                        If lWork < i Then
                            lWork = i
                        End If
                    End If
                Next
            Next

            lReportNo = 1
            lPageNo = lSheetNumber
            ' MAX + 1 lets a second breakdown sheet continue numbering after the first. A stored
            ' maximum of -1 or less falls back to 1.
            lLineNo = CInt(gclsDbWork.ExecuteScalarNum("SELECT MAX(LineNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eUtiwake) + 1)
            If lLineNo <= 0 Then
                lLineNo = 1
            End If
            ' Rows 0 to 2 are skipped as the header. Each item then uses rows lRow, lRow+1 (name)
            ' and lRow+2 (spec, quantity, unit).
            lRow = 3
            bSetFirst = True
            ' The loop stops just before the item whose name row holds 直接工事費計, so that total line
            ' is never stored.
            Do While (lRow < lRows)
                ' 次の行に”直接工事費計”があるなら抜ける
                If InStr(.Item(lRow + 1, 0).Text, "直接工事費計") > 0 Then
                    Exit Do
                End If
                ' 項目１行結合部
                Array.Clear(ColX, 0, ColX.Length)
                ' The buffer is reset for every item, and the numeric slots default to "0" so that
                ' empty cells are stored as zero. ColX(34) = "0" marks an item with no reference.
                ColX(18) = "0"
                ColX(19) = "0"
                ' add ----- '623 -----
                ColX(27) = "0"
                ColX(28) = "0"
                ColX(29) = "0"
                ColX(30) = "0"
                ColX(31) = "0"
                ColX(32) = "0"
                ' end ----- '623 -----
                ColX(33) = "0"
                ColX(34) = "0"
                sText = .Item(lRow + 1, 0).Text
                ' The name is placed in slot 20 to 24 by its leading spaces, deepest first. With
                ' lWork = 8, eight spaces go to 24, six to 23, four to 22, two to 21 and none to
                ' 20. If lWork is 0, the first test always holds and every name goes to 24.
                If Left(sText, lWork) = Space(lWork) Then
                    ColX(24) = Trim(sText)
                ElseIf Left(sText, 6) = Space(6) Then
                    ColX(23) = Trim(sText)
                ElseIf Left(sText, 4) = Space(4) Then
                    ColX(22) = Trim(sText)
                ElseIf Left(sText, 2) = Space(2) Then
                    ColX(21) = Trim(sText)
                Else
                    ' A name with exactly one leading space is treated as the deepest level.
                    If Left(sText, 1) <> Space(1) Then
                        ColX(20) = Trim(sText)
                    Else
                        ColX(24) = Trim(sText)
                    End If
                End If
                ' Trimmed here because the unit in slot 26 is kept untrimmed.
                ColX(25) = Trim(.Item(lRow + 2, 0).Text)
                ' 単位はトリムしない
                ColX(26) = .Item(lRow + 2, 2).Text
                ' The quantity is taken from column 1 of the third row.
                ColX(27) = ThatsNullNum(.Item(lRow + 2, 1).Text)
                ' 単価、金額、掛率、設計書コードは文字列そのまま
                ColX(35) = Trim(.Item(lRow, 6).Text & " " & .Item(lRow + 1, 6).Text & " " & .Item(lRow + 2, 6).Text)
                ' 単価行にＡ，Ｂ，Ｃ，特番号を調べる
                sText = ThatsNull(.Item(lRow + 2, 5).Text)
                ' A reference in column 5 such as "Ｂ…号" stores GetValNumber's code in slot 33 and
                ' the referenced kind in slot 34. The Like patterns need both the leading mark and
                ' the trailing 号.
                If sText.Length > 0 Then
                    Dim sValNumber As String
                    sValNumber = GetValNumber(sText)
                    If sText Like "Ａ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eMeisai
                    ElseIf sText Like "Ｂ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika1
                    ElseIf sText Like "Ｃ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika2
                    ElseIf sText Like "特*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika3
                    ElseIf sText Like "単*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika4
                    ElseIf sText Like "J*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika5
                    End If
                End If

                gclsDbWork.AddNew("PdfStreamHead")
                gclsDbWork.AddData("ReportId", genumReport.eUtiwake)
                gclsDbWork.AddData("ReportNo", lReportNo)
                gclsDbWork.AddData("LineNo", lLineNo)
                gclsDbWork.AddData("PageNo", lPageNo)
                ' Writes slots 18 to 39 by name from gsColName. Slot 26 keeps its spacing, and
                ' every other slot is trimmed and passed through DeleteDoubleSpace.
                For i = 18 To 39
                    If i = 26 Then
                        gclsDbWork.AddData(gsColName(i), ColX(i))
                    Else
                        gclsDbWork.AddData(gsColName(i), DeleteDoubleSpace(Trim(ColX(i))))
                    End If
                Next
                ' Only the first record written by this call gets the BodyDelimiter marker.
                If bSetFirst = True Then
                    gclsDbWork.AddData("BodyDelimiter", glBODYDELIMITER_HEADTOP)
                    bSetFirst = False
                End If
                gclsDbWork.AddUpdate()
                ' add ----- '623 -----
                ' 行の増加に応じた連番の振り方を「明細」と合わせる
                lLineNo = lLineNo + 1
                ' Steps 3 rows per item; on a 40-row page, items sit at rows 3 to 38. Trace: lRow
                ' goes 36 → 39, and (39 + 1) Mod 40 = 0 jumps to 43, which skips rows 39 to 42 and
                ' lands past the next page's three header rows.
                lRow = lRow + 3
                If (lRow + 1) Mod 40 = 0 Then
                    lRow = lRow + 4
                End If
                ' end ----- '623 -----
            Loop
        End With
        XlsSheet = Nothing
        XlsToMdbUtiwake = Err.Number
        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Reads A-costing sheets made of 42-row pages. Each page starts with a 5-row heading and then
    ''' holds up to 12 three-row items. Headings carrying a new unit-price number open a new
    ''' ReportNo, where LineNo restarts at 1.
    ''' </summary>
    Private Function XlsToMdbMeisai(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal lSheetNumber As Integer) As Integer
        On Error Resume Next
        Dim XlsSheet As C1.C1Excel.XLSheet
        Dim lRow As Integer, lRows As Integer, eCol As genumCol, i As Integer, sText As String
        Dim ColX(40) As String
        Dim lReportNo As Integer, lLineNo As Integer, lPageNo As Integer
        Dim sTanka As String

        XlsSheet = xlsBook.Sheets(sSheetName)
        With XlsSheet
            lRows = .Rows.Count
            ' Starts one past the highest eMeisai ReportNo already stored, or at 1. Each new
            ' heading increments it again before its heading record is written.
            lReportNo = CInt(gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eMeisai))
            If lReportNo <= 0 Then
                lReportNo = 1
            Else
                lReportNo += 1
            End If
            lPageNo = lSheetNumber
            lLineNo = 1
            lRow = 0
            sTanka = ""
            Do While (lRow < lRows)
                ' A row holding eight spaces and then 計 ends the page, and lRow jumps to the next
                ' page start, Int((lRow + 1) / 42) * 42 + 42. For example, lRow = 50 gives Int(51
                ' / 42) * 42 + 42 = 84.
                If InStr(.Item(lRow + 1, 0).Text, "        計") > 0 Then
                    ' add ----- '623 -----
                    lRow = Int((lRow + 1) / 42) * 42 + 43 - 1
                    ' end ----- '623 -----
                    If lRow >= lRows Then Exit Do
                End If
                ' 改ページごとの先頭行に項目を出力する
                If (lRow + 1) Mod 42 = 1 Then
                    ' Page heads fall where lRow Mod 42 = 0, that is rows 0, 42 and 84. Slot 34
                    ' holds this sheet's own kind for the heading record.
                    Array.Clear(ColX, 0, ColX.Length)
                    ColX(18) = "0"
                    ColX(19) = "0"
                    ' add ----- '623 -----
                    ColX(27) = "0"
                    ColX(28) = "0"
                    ColX(29) = "0"
                    ColX(30) = "0"
                    ColX(31) = "0"
                    ColX(32) = "0"
                    ' end ----- '623 -----
                    ColX(33) = "0"
                    ColX(34) = genumReport.eMeisai
                    ColX(24) = Trim(.Item(lRow + 2, 0).Text)
                    ' Column 6 of the heading's third row holds space-separated tokens, and the
                    ' second token becomes the unit.
                    sText = ThatsNull(.Item(lRow + 2, 6).Text)
                    ' Collapses runs of spaces while a double space remains after the first
                    ' character.
                    Do While sText.IndexOf("  ") > 0
                        sText = Replace(sText, "  ", " ")
                    Loop
                    Dim sSplit() As String
                    sSplit = Split(sText, " ")
                    ' Padding to three entries keeps sSplit(1) addressable (Nothing) when the text
                    ' has a single token.
                    ReDim Preserve sSplit(2)
                    ColX(26) = sSplit(1)
                    ColX(27) = GetNumInText(.Item(lRow + 2, 6).Text)
                    ' ‘(単位)単価頁’を出力する
                    ColX(33) = GetValNumber(Trim(.Item(lRow + 1, 0).Text))
                    ' The same number as the previous page means a continuation page. No heading
                    ' record is written, and ReportNo and LineNo carry on.
                    If sTanka = ColX(33) Then
                    Else
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", genumReport.eMeisai)
                        gclsDbWork.AddData("ReportNo", lReportNo)
                        ' The heading record takes LineNo 0, ahead of its items, which start at 1.
                        gclsDbWork.AddData("LineNo", 0)
                        gclsDbWork.AddData("PageNo", lPageNo)
                        For eCol = genumCol.eMusi To 39
                            If eCol = genumCol.eUnit Then
                                gclsDbWork.AddData(gsColName(eCol), ColX(eCol))
                            Else
                                gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(ColX(eCol))))
                            End If
                        Next
                        gclsDbWork.AddUpdate()
                        sTanka = ColX(33)
                    End If
                    ' Skips the five heading rows, so the first item of a page starts at row 5, 47
                    ' and so on.
                    lRow += 5
                End If
                ' データを溜める
                Array.Clear(ColX, 0, ColX.Length)
                ' The item buffer is reset on every pass. Slot 34 = "0" means no reference unless
                ' column 5 supplies one.
                ColX(18) = "0"
                ColX(19) = "0"
                ' add ----- '623 -----
                ColX(27) = "0"
                ColX(28) = "0"
                ColX(29) = "0"
                ColX(30) = "0"
                ColX(31) = "0"
                ColX(32) = "0"
                ' end ----- '623 -----
                ColX(33) = "0"
                ColX(34) = "0"
                ' Unlike the breakdown reader, the name is always in slot 24 here, with no
                ' indentation levels.
                ColX(24) = Trim(.Item(lRow + 1, 0).Text)
                ColX(25) = Trim(.Item(lRow + 2, 0).Text)
                ' The unit is trimmed here, even though the write loop leaves slot 26 as given.
                ColX(26) = Trim(.Item(lRow + 2, 2).Text)
                ColX(27) = ThatsNullNum(Trim(.Item(lRow + 2, 1).Text))
                ColX(35) = Trim(.Item(lRow, 6).Text & " " & .Item(lRow + 1, 6).Text & " " & .Item(lRow + 2, 6).Text)
                ' 単価行にＡ，Ｂ，Ｃ，特番号を調べる
                sText = ThatsNull(.Item(lRow + 2, 5).Text)
                ' Same reference lookup as the breakdown reader.
                If sText.Length > 0 Then
                    Dim sValNumber As String
                    sValNumber = GetValNumber(sText)
                    If sText Like "Ａ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eMeisai
                    ElseIf sText Like "Ｂ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika1
                    ElseIf sText Like "Ｃ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika2
                    ElseIf sText Like "特*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika3
                    ElseIf sText Like "単*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika4
                    ElseIf sText Like "J*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika5
                    End If
                End If
                ' データ出力
                gclsDbWork.AddNew("PdfStreamHead")
                gclsDbWork.AddData("ReportId", genumReport.eMeisai)
                gclsDbWork.AddData("ReportNo", lReportNo)
                gclsDbWork.AddData("LineNo", lLineNo)
                gclsDbWork.AddData("PageNo", lPageNo)

                For i = 18 To 39
                    If i = 26 Then
                        gclsDbWork.AddData(gsColName(i), ColX(i))
                    Else
                        gclsDbWork.AddData(gsColName(i), DeleteDoubleSpace(Trim(ColX(i))))
                    End If
                Next
                gclsDbWork.AddUpdate()
                lLineNo = lLineNo + 1
                ' Items sit at rows 5, 8 … 38 of a page. Trace: 38 → 41, and (41 + 1) Mod 42 = 0
                ' moves it to 42, the next page's heading row.
                lRow = lRow + 3
                If (lRow + 1) Mod 42 = 0 Then
                    lRow += 1
                End If
            Loop
        End With
        XlsSheet = Nothing
        XlsToMdbMeisai = Err.Number
        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Same page layout and numbering as the A-costing reader, but stored under the kind passed in.
    ''' The heading also takes a specification from its fourth row, and records are written by
    ''' genumCol from eMusi to 39.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal lSheetNumber As Integer, ByVal eReport As genumReport) As Integer
        On Error Resume Next
        Dim XlsSheet As C1.C1Excel.XLSheet
        Dim lRow As Integer, lRows As Integer, eCol As genumCol, sText As String
        Dim ColX(40) As String
        Dim lReportNo As Integer, lLineNo As Integer, lPageNo As Integer
        Dim sTanka As String

        XlsSheet = xlsBook.Sheets(sSheetName)
        With XlsSheet
            lRows = .Rows.Count
            ' ReportNo is counted separately for each eReport value.
            lReportNo = CInt(gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & eReport))
            If lReportNo <= 0 Then
                lReportNo = 1
            Else
                lReportNo += 1
            End If
            lPageNo = lSheetNumber
            lLineNo = 1
            lRow = 0
            sTanka = ""
            Do While (lRow < lRows)
                ' The same end-of-page jump as the A-costing reader: lRow = 20 gives Int(21 / 42)
                ' * 42 + 42 = 42.
                If InStr(.Item(lRow + 1, 0).Text, "        計") > 0 Then
                    ' add ----- '623 -----
                    lRow = Int((lRow + 1) / 42) * 42 + 43 - 1
                    ' end ----- '623 -----
                    If lRow >= lRows Then Exit Do
                End If
                ' 改ページごとの先頭行に項目を出力する
                If (lRow + 1) Mod 42 = 1 Then
                    ' The heading buffer tags slot 34 with eReport, so each heading record carries
                    ' its own kind.
                    Array.Clear(ColX, 0, ColX.Length)
                    ColX(18) = "0"
                    ColX(19) = "0"
                    ' add ----- '623 -----
                    ColX(27) = "0"
                    ColX(28) = "0"
                    ColX(29) = "0"
                    ColX(30) = "0"
                    ColX(31) = "0"
                    ColX(32) = "0"
                    ' end ----- '623 -----
                    ColX(33) = "0"
                    ColX(34) = eReport
                    ColX(24) = Trim(.Item(lRow + 2, 0).Text)
                    ' add ----- '623 -----
                    sText = Trim(.Item(lRow + 3, 0).Text)
                    ' Removes full-width parentheses and one trailing comma. Trace: "（ 10kg, ）" →
                    ' " 10kg, " → trim "10kg," → "10kg". Text not wrapped in both parentheses is
                    ' kept as it is.
                    If sText.Length > 0 Then
                        If sText.Substring(0, 1) = "（" AndAlso sText.Substring((sText.Length - 1), 1) = "）" Then
                            sText = Trim(sText.Substring(1, (sText.Length - 2)))
                            If sText.Substring((sText.Length - 1), 1) = "," Then
                                sText = Trim(sText.Substring(0, (sText.Length - 1)))
                            End If
                        End If
                    End If
                    ColX(25) = sText
                    ' end ----- '623 -----
                    sText = ThatsNull(.Item(lRow + 2, 6).Text)
                    ' Collapses runs of spaces while a double space remains after the first
                    ' character, so the second Split token is the unit.
                    Do While sText.IndexOf("  ") > 0
                        sText = Replace(sText, "  ", " ")
                    Loop
                    Dim sSplit() As String
                    sSplit = Split(sText, " ")
                    ReDim Preserve sSplit(2)
                    ColX(26) = sSplit(1)
                    ColX(27) = GetNumInText(.Item(lRow + 2, 6).Text)
                    ' ‘(単位)単価頁’を出力する
                    ColX(33) = GetValNumber(Trim(.Item(lRow + 1, 0).Text))
                    ' Matching the previous heading's number continues the same ReportNo across
                    ' pages. A new number increments ReportNo and resets LineNo.
                    If sTanka = ColX(33) Then
                    Else
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", eReport)
                        gclsDbWork.AddData("ReportNo", lReportNo)
                        gclsDbWork.AddData("LineNo", 0)
                        gclsDbWork.AddData("PageNo", lPageNo)
                        ' eUnit is written untrimmed; every other slot is trimmed and passed
                        ' through DeleteDoubleSpace.
                        For eCol = genumCol.eMusi To 39
                            If eCol = genumCol.eUnit Then
                                gclsDbWork.AddData(gsColName(eCol), ColX(eCol))
                            Else
                                gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(ColX(eCol))))
                            End If
                        Next
                        gclsDbWork.AddUpdate()
                        sTanka = ColX(33)
                    End If
                    lRow += 5
                End If
                ' データを溜める
                Array.Clear(ColX, 0, ColX.Length)
                ColX(18) = "0"
                ColX(19) = "0"
                ' add ----- '623 -----
                ColX(27) = "0"
                ColX(28) = "0"
                ColX(29) = "0"
                ColX(30) = "0"
                ColX(31) = "0"
                ColX(32) = "0"
                ' end ----- '623 -----
                ColX(33) = "0"
                ColX(34) = "0"
                ' Item rows: name at lRow+1, specification and unit at lRow+2, quantity in column
                ' 1.
                ColX(24) = Trim(.Item(lRow + 1, 0).Text)
                ColX(25) = Trim(.Item(lRow + 2, 0).Text)
                ColX(26) = Trim(.Item(lRow + 2, 2).Text)
                ' add ----- '623 -----
                ColX(27) = ThatsNullNum(Trim(.Item(lRow + 2, 1).Text))
                ' end ----- '623 -----
                ColX(35) = Trim(.Item(lRow, 6).Text & " " & .Item(lRow + 1, 6).Text & " " & .Item(lRow + 2, 6).Text)
                ' 単価行にＡ，Ｂ，Ｃ，特番号を調べる
                sText = ThatsNull(.Item(lRow + 2, 5).Text)
                If sText.Length > 0 Then
                    Dim sValNumber As String
                    sValNumber = GetValNumber(sText)
                    If sText Like "Ａ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eMeisai
                    ElseIf sText Like "Ｂ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika1
                    ElseIf sText Like "Ｃ*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika2
                    ElseIf sText Like "特*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika3
                    ElseIf sText Like "単*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika4
                    ElseIf sText Like "J*号" Then
                        ColX(33) = sValNumber
                        ColX(34) = genumReport.eDaika5
                    End If
                End If
                ' データ出力
                gclsDbWork.AddNew("PdfStreamHead")
                gclsDbWork.AddData("ReportId", eReport)
                gclsDbWork.AddData("ReportNo", lReportNo)
                gclsDbWork.AddData("LineNo", lLineNo)
                gclsDbWork.AddData("PageNo", lPageNo)
                ' Records are keyed by eReport, while slot 34 holds the referenced kind (or "0").
                For eCol = genumCol.eMusi To 39
                    If eCol = genumCol.eUnit Then
                        gclsDbWork.AddData(gsColName(eCol), ColX(eCol))
                    Else
                        gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(ColX(eCol))))
                    End If
                Next
                gclsDbWork.AddUpdate()
                ' add ----- '623 -----
                ' 行の増加に応じた連番の振り方を「明細」と合わせる
                lLineNo = lLineNo + 1
                ' The same 42-row stepping as the A-costing reader: 38 → 41 → 42.
                lRow = lRow + 3
                If (lRow + 1) Mod 42 = 0 Then
                    lRow = lRow + 1
                End If
                ' end ----- '623 -----

            Loop
        End With
        XlsSheet = Nothing
        XlsToMdbDaika = Err.Number
        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function
    ''' <summary>
    ''' Turns a reference such as "X12-3号" into a single number string, taking the part before the
    ''' hyphen as thousands.
    ''' </summary>
    Private Function GetValNumber(ByVal s As String) As String
        Dim v() As String
        v = Split(s, "-")
        ' Padding to two entries keeps v(1) addressable (Nothing) when the text has no hyphen.
        ReDim Preserve v(1)
        Dim lVal1 As Integer, lVal2 As Integer
        lVal1 = CInt(GetNumInText(v(0)))
        lVal2 = CInt(GetNumInText(v(1)))
        ' If GetNumInText yields 12 and 3 for the two parts, the result is 12 * 1000 + 3 =
        ' "12003".
        GetValNumber = (lVal1 * 1000 + lVal2).ToString
    End Function
End Class
