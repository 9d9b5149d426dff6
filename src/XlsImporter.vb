' Reads two fixed sheets of a C1Excel workbook laid out in pages of 40 rows and turns each item
' into a "PdfStreamHead" record through gclsDbWork's AddNew, AddData and AddUpdate calls. XlsToMdb
' picks the reader by sheet name. Each reader fills a 41-slot string buffer indexed by genumCol,
' then writes slots eMusi to 39 under the names in gsColName. The name helpers give callers fixed
' sheet and document titles. Every routine runs under On Error Resume Next, so a failing cell read
' or write does not stop the scan.
Imports C1.C1Excel

Public Class XlsImporter
    ''' <summary>
    ''' Resizes the caller's array to three slots; the first name is empty and the other two are
    ''' fixed labels.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next

        ReDim sFileNames(2)
        sFileNames(0) = ""                  '別帳票
        sFileNames(1) = "(設計図書)"
        sFileNames(2) = "(見積参考資料)"
    End Sub

    ''' <summary>
    ''' Resizes to two slots holding the only two sheet names that XlsToMdb dispatches on.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next

        ReDim sSheetNames(1)
        sSheetNames(0) = "工事内訳表"
        sSheetNames(1) = "施工代価表"
    End Sub

    ''' <summary>
    ''' The caller must size the array with at least two rows and with columns covering these
    ''' genumReport values; an out-of-range index is skipped by On Error Resume Next and the other
    ''' slots are still filled.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next
        sDocumentNames(0, genumReport.eUtiwake) = "工事内訳表"
        sDocumentNames(0, genumReport.eDaika1) = "施工代価表"
        sDocumentNames(1, genumReport.eDaika1) = "施工 第,号表"
    End Sub

    '-----------------------------------------------------------------------
    ' 機能      : エクセルが１帳票１シートの時にフォーマットテーブルに
    '             挿入する値を求める
    ' 返り値    : 0             正常
    '             0以外         エラー
    ' 機能説明  : １帳票１シートのフォーマット値を求める タイプがある場合の処理
    '-----------------------------------------------------------------------
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next

        ' Writes one eDaika1 record with ReportNo, LineNo and PageNo all -1, so it cannot share
        ' numbers with rows from XlsToMdbDaika, which start at 0 or 1; the function returns 0 even
        ' if the write failed.
        With gclsDbWork
            .AddNew("PdfStreamHead")
            .AddData("ReportId", genumReport.eDaika1)
            .AddData("ReportNo", -1)
            .AddData("LineNo", -1)
            .AddData("PageNo", -1)
            .AddData("Level3", "UserCodeFormat") '表形式
            .AddData("hName", "施工 第,号表") '帳票見出し
            .AddUpdate()
        End With

        XlsToMdbInitType = 0
    End Function

    '-----------------------------------------------------------------------
    ' 機能      : エクセルの入力データをtmpPdfStreamHeadに書き込み
    ' 返り値    : 0             正常
    '             0以外         エラー
    ' 機能説明  : 
    '-----------------------------------------------------------------------
    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next
        Dim lResult As Integer

        'シートごとに処理を振り分ける
        If (sSheetName = "工事内訳表") Then
            ' Each reader gets its own slice of the progress range, 10–50 and 50–90; any other
            ' name leaves lResult at 0, so nothing is read and success is returned.
            lResult = XlsToMdbUtiwake(xlsBook, "工事内訳表を読込中...", "3/4", 10, 50)
        ElseIf (sSheetName = "施工代価表") Then
            lResult = XlsToMdbDaika(xlsBook, "施工代価表を読込中...", "3/4", 50, 90)
        End If

        XlsToMdb = lResult

        If Err.Number <> 0 Then Call ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

    '-----------------------------------------------------------------------
    ' 機能      : エクセルの入力データをtmpPdfStreamHeadに書き込み
    ' 返り値    : 0             正常
    '             0以外         エラー
    ' 機能説明  : 
    '-----------------------------------------------------------------------
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next
        Dim xlsSheet As XLSheet
        Dim lRow As Integer
        Dim lRows As Integer
        Dim eCol As genumCol
        Dim sSheetData(40) As String
        Dim sCell As String
        Dim lpos As Integer
        Dim lPgNo, lLnNo As Integer

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        ' The first item starts at row 3 and each item spans four rows, lRow to lRow+3.
        xlsSheet = xlsBook.Sheets("工事内訳表")
        With xlsSheet
            lRows = .Rows.Count
            ' PageNo starts at 1 and LineNo keeps counting across pages; it grows for every
            ' four-row block, including blocks that write no record, so LineNo values can have
            ' gaps.
            lPgNo = 1 : lLnNo = 1 '2004.02.13.
            lRow = 3
            ' Scanning stops at a row whose first column reads 直接工事費, or when lRow reaches lRows -
            ' 1.
            Do While lRow < lRows - 1
                If (.Item(lRow, 0).Text = "直接工事費") Then Exit Do
                ' The buffer is cleared for each item so no value carries over from the previous
                ' one; the numeric slots are then reset to "0".
                Call Array.Clear(sSheetData, 0, sSheetData.Length)

                sSheetData(18) = "0"
                sSheetData(19) = "0"
                sSheetData(27) = "0"
                sSheetData(28) = "0"
                sSheetData(29) = "0"
                sSheetData(30) = "0"
                sSheetData(31) = "0"
                sSheetData(32) = "0"
                sSheetData(33) = "0"
                sSheetData(34) = "0"
                'Col.2〜５（品名） の取得 （ただし、複数行をまとめて）
                Dim lLevel As Integer
                ' Columns 1–4 of the item's first row go to slots 20–23, and lpos ends as the
                ' deepest level with text; for example, text only in columns 1 and 2 gives lpos 1.
                lpos = -1  'Col.3の文字の最後の文字位置
                For lLevel = 0 To 3
                    sSheetData(20 + lLevel) = .Item(lRow, lLevel + 1).Text
                    If (Len(sSheetData(20 + lLevel)) > 0) Then lpos = lLevel
                Next
                'Col.6（数量 ＋ 出来高 ＋ 単位 の取得）（数量は上書き）
                If (Len(.Item(lRow, 7).Text) <> 0) Then lpos = -1 ' 数量欄は 品名欄は別名欄 ＆ 数量なし ならば品名欄へセットする
                ' Text in column 7 (line above) sets lpos to -1, which suppresses the record
                ' later; column 8 of the first row goes to slot 24.
                sSheetData(24) = .Item(lRow, 8).Text

                ' Text in slot 24 forces lpos to 4, marking a line that carries its own unit and
                ' quantity.
                If (Len(sSheetData(24)) > 0) Then lpos = 4    '単位欄が入っているデータは、別名が隣あっていても独立した行
                ' Slot 25 gathers column 8 from the next three rows: the second is joined with a
                ' line break, the third with a line break only if none is there yet, else with a
                ' space, so "A","B","C" gives "A" newline "B C".
                sSheetData(25) = DeleteDoubleSpace(.Item(lRow + 1, 8).Text)    '数量欄の複数行をまとめる
                If (Len(.Item(lRow + 2, 8).Text) > 0) Then
                    If (Len(sSheetData(25)) = 0) Then
                        sSheetData(25) = .Item(lRow + 2, 8).Text
                    Else
                        sSheetData(25) = sSheetData(25) & vbNewLine & .Item(lRow + 2, 8).Text
                    End If
                End If
                If (Len(.Item(lRow + 3, 8).Text) > 0) Then
                    If (Len(sSheetData(25)) = 0) Then
                        sSheetData(25) = .Item(lRow + 3, 8).Text
                    Else
                        If (InStr(sSheetData(25), vbNewLine) = 0) Then
                            sSheetData(25) = sSheetData(25) & vbNewLine & .Item(lRow + 3, 8).Text
                        Else
                            sSheetData(25) = sSheetData(25) & " " & .Item(lRow + 3, 8).Text
                        End If
                    End If
                End If
                ' For a name-only line (lpos below 4), the gathered text is appended to the
                ' deepest name slot with line breaks turned into spaces, and slot 25 is emptied.
                If (lpos < 4 And Len(sSheetData(25)) > 0) Then
                    sSheetData(20 + lpos) = sSheetData(20 + lpos) & " " & Replace(sSheetData(25), vbNewLine, " ")
                    sSheetData(25) = ""
                End If

                ' Name-only lines get unit 式 and quantity 1; otherwise unit and quantity come from
                ' columns 19 and 18 of the item's last row, falling back to a full-width space and
                ' "0".
                If (lpos < 4) Then
                    sSheetData(26) = "式"
                    sSheetData(27) = "1"
                Else
                    'Col.19取得
                    sSheetData(26) = DeleteDoubleSpace(.Item(lRow + 3, 19).Text)
                    If Len(sSheetData(26)) = 0 Then
                        sSheetData(26) = "　"
                    End If
                    'col.18取得
                    sSheetData(27) = GetNumericString(.Item(lRow + 3, 18).Text)
                    If Not IsNumeric(sSheetData(27)) Then
                        sSheetData(27) = "0"
                    End If
                End If
                sCell = .Item(lRow + 3, 23).Text
                ' A column-23 cell matching 施工*#号表 loses its hyphens and is reduced by
                ' GetNumInText; any other text becomes "", which fails IsNumeric.
                If sCell Like "施工*#号表" Then
                    sCell = Replace(sCell, "-", "")
                    sCell = GetNumInText(sCell)
                Else
                    sCell = ""
                End If
                ' With a number, slot 33 holds it and slot 34 becomes 6; without one, line breaks
                ' left in slot 25 become full-width spaces.
                If (IsNumeric(sCell)) Then
                    sSheetData(33) = sCell
                    sSheetData(34) = 6
                Else
                    sSheetData(25) = Replace(sSheetData(25), vbNewLine, "　")
                End If

                ' Only lpos 0–4 writes a record, so an item with text in column 7, or with all
                ' name columns and column 8 empty, is skipped.
                If (lpos >= 0 And lpos <= 4) Then
                    With gclsDbWork
                        .AddNew("PdfStreamHead")
                        .AddData("ReportId", genumReport.eUtiwake)
                        .AddData("ReportNo", 1)
                        .AddData("LineNo", lLnNo)
                        .AddData("PageNo", lPgNo)
                        ' Every slot except the unit is trimmed and passed through
                        ' DeleteDoubleSpace; the unit goes in unchanged, so its full-width space
                        ' placeholder reaches the record as set.
                        For eCol = genumCol.eMusi To 39
                            If (eCol <> genumCol.eUnit) Then
                                .AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sSheetData(eCol))))
                            Else
                                .AddData(gsColName(eCol), sSheetData(eCol))
                            End If
                        Next
                        .AddUpdate()
                    End With
                End If

                lLnNo = lLnNo + 1
                lRow = lRow + 4

                ' Items sit at page offsets 3, 7, …, 35; after the ninth, lRow is 39, (39 + 1) Mod
                ' 40 = 0, and four more rows move it to 43, offset 3 of the next page.
                If ((lRow + 1) Mod 40 = 0) Then '1ページ分完了
                    lPgNo = lPgNo + 1
                    lRow = lRow + 4
                    ' Progress is scaled into lMsgStart–lMsgEnd: with start 10, end 50, lRows 400
                    ' and lRow 43, Int(43 / 400 * 40) + 10 = 14.
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRows * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If
            Loop
        End With
        xlsSheet = Nothing

        ' Returns the pending error number, 0 when none occurred, before showing and clearing it.
        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then Call ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

    '-----------------------------------------------------------------------
    ' 機能      : エクセルの入力データをtmpPdfStreamHeadに書き込み
    ' 返り値    : 0             正常
    '             0以外         エラー
    ' 機能説明  : 
    '-----------------------------------------------------------------------
    Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next
        Dim xlsSheet As XLSheet
        Dim lRow As Integer
        Dim lRows As Integer
        Dim eCol As genumCol
        Dim sSheetData(40) As String
        Dim sCell As String
        Dim lPgNo, lLnNo As Integer
        Dim sTmpHead As String, lRepNo As Integer

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("施工代価表")
        With xlsSheet
            lRows = .Rows.Count
            ' Each page opens with a three-row header block at offset 0, followed by three-row
            ' detail blocks; lPgNo starts at 0 because the first header raises it to 1.
            lPgNo = 0 : lLnNo = 1    '2004.02.13.
            lRow = 0
            ' sTmpHead keeps the reference number of the last header written, and lRepNo counts
            ' the distinct headers.
            sTmpHead = "" : lRepNo = 0


            Do While lRow < lRows - 1
                sCell = .Item(lRow + 1, 0).Text
                If Left(sCell, 2) = "＊＊" Then '１行目の判定
                    ' A ＊＊ mark in column 0 of row lRow+1 jumps to the first row of the page after
                    ' that row's page: lRow 12 gives Int(13 / 40) * 40 + 40 = 40, and lRow 39
                    ' gives 80.
                    lRow = Int((lRow + 1) / 40) * 40 + 41 - 1 '次行ページ以降
                    If (lRow >= lRows) Then Exit Do
                End If
                'ページ数進行表示
                If (lRow Mod 40 = 0) Then
                    ' The header is read only at a page start; progress is scaled the same way as
                    ' in XlsToMdbUtiwake.
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRows * (lMsgEnd - lMsgStart)) + lMsgStart)

                    'Step.1 行データを取り込み、データを作成する
                    Call Array.Clear(sSheetData, 0, sSheetData.Length)
                    '明細・計 (Col.20以降）
                    '   固定項目をセット
                    sSheetData(18) = "0"
                    sSheetData(19) = "0"
                    sSheetData(27) = "0"
                    sSheetData(28) = "0"
                    sSheetData(29) = "0"
                    sSheetData(30) = "0"
                    sSheetData(31) = "0"
                    sSheetData(32) = "0"
                    sSheetData(33) = "0"
                    ' Unlike detail rows, the header always carries 6 in slot 34.
                    sSheetData(34) = 6 ' 施工 第,号表
                    'Col.2 （品名）の取得 （ただし、複数行をまとめて）
                    sSheetData(24) = .Item(lRow, 0).Text 'Col.2'
                    ' Slot 24 is column 0 of the first row; slot 25 joins columns 0, 18 and 25 of
                    ' the second row with the same line-break-then-space rule.
                    sSheetData(25) = DeleteDoubleSpace(.Item(lRow + 1, 0).Text)
                    If (Len(.Item(lRow + 1, 18).Text) > 0) Then
                        If (Len(sSheetData(25)) = 0) Then
                            sSheetData(25) = .Item(lRow + 1, 18).Text
                        Else
                            sSheetData(25) = sSheetData(25) & vbNewLine & .Item(lRow + 1, 18).Text '数量欄にもあれば連結
                        End If
                    End If
                    If (Len(.Item(lRow + 1, 25).Text) > 0) Then
                        If (Len(sSheetData(25)) = 0) Then
                            sSheetData(25) = .Item(lRow + 1, 25).Text
                        Else
                            If (InStr(sSheetData(25), vbNewLine) = 0) Then
                                sSheetData(25) = sSheetData(25) & vbNewLine & .Item(lRow + 1, 25).Text
                            Else
                                sSheetData(25) = sSheetData(25) & " " & .Item(lRow + 1, 25).Text
                            End If
                        End If
                    End If
                    'Col.27　施工*号表ならばNoを取得
                    sCell = ""
                    ' A match on 施工*#号表 is reduced to its number; other text is kept as read, so
                    ' it reaches slot 33 only if it is already numeric.
                    sCell = .Item(lRow, 22).Text
                    If sCell Like "施工*#号表" Then
                        sCell = Replace(sCell, "-", "")
                        sCell = GetNumInText(sCell)
                    End If
                    If (IsNumeric(sCell)) Then sSheetData(33) = sCell
                    'Col.20　「ヒラ」
                    sSheetData(27) = .Item(lRow + 1, 30).Text
                    'col.29 取得
                    If Not IsNumeric(sSheetData(27)) Then
                        sSheetData(27) = "0"
                    End If
                    'Col.28取得
                    sSheetData(26) = .Item(lRow + 1, 35).Text
                    ' Slot 27 came from column 30 and slot 26 from column 35 of the second row; an
                    ' empty slot 26 becomes a full-width space.
                    If (Len(sSheetData(26)) = 0) Then
                        sSheetData(26) = "　"
                    End If
                    '帳票見出し/No,行No,ページ番号を判定してセット
                    If sTmpHead = sSheetData(33) Then
                        ' An equal number continues the same report on a new page, so only PageNo
                        ' advances; PageNo is never reset, so it counts pages across the whole
                        ' sheet.
                        lPgNo = lPgNo + 1
                    Else
                        ' A new number opens the next report with LineNo restarting at 1 and a
                        ' header record at LineNo 0; slot 33 is never empty, so the first header
                        ' always opens report 1, e.g. headers 12, 12, 13 give ReportNo 1, 1, 2 and
                        ' PageNo 1, 2, 3.
                        lPgNo = lPgNo + 1
                        lRepNo = lRepNo + 1
                        lLnNo = 1
                        With gclsDbWork
                            .AddNew("PdfStreamHead")
                            .AddData("ReportId", genumReport.eDaika1)
                            .AddData("ReportNo", lRepNo)
                            .AddData("LineNo", 0)
                            .AddData("PageNo", lPgNo)
                            For eCol = genumCol.eMusi To 39
                                If (eCol <> genumCol.eUnit) Then
                                    .AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sSheetData(eCol))))
                                Else
                                    .AddData(gsColName(eCol), sSheetData(eCol))
                                End If
                            Next
                            .AddUpdate()
                        End With
                        sTmpHead = sSheetData(33)
                    End If

                    ' Skips the header's three rows and falls through, so the first detail block
                    ' is read in the same pass.
                    lRow = lRow + 3
                End If

                'Step.2 行データを取り込み、データを作成する
                Call Array.Clear(sSheetData, 0, sSheetData.Length)
                '明細・計 (Col.20以降）
                '   固定項目をセット
                sSheetData(18) = "0"
                ' Detail blocks are read on every pass; slot 34 is reset to "0" and is set to 6
                ' only when the block holds a reference.
                sSheetData(19) = "0"
                sSheetData(27) = "0"
                sSheetData(28) = "0"
                sSheetData(29) = "0"
                sSheetData(30) = "0"
                sSheetData(31) = "0"
                sSheetData(32) = "0"
                sSheetData(33) = "0"
                sSheetData(34) = "0" '  施工 第,号表
                'Col.5（品名）の取得
                sSheetData(24) = .Item(lRow, 0).Text
                ' Slot 24 is column 0 of the first row; slot 25 joins column 1 of the second and
                ' third rows with a line break.
                sSheetData(25) = DeleteDoubleSpace(.Item(lRow + 1, 1).Text)
                If (Len(.Item(lRow + 2, 1).Text) > 0) Then
                    If (Len(sSheetData(25)) = 0) Then
                        sSheetData(25) = .Item(lRow + 2, 1).Text
                    Else
                        sSheetData(25) = sSheetData(25) & vbNewLine & .Item(lRow + 2, 1).Text
                    End If
                End If
                'Col.28　相手先
                sSheetData(26) = DeleteDoubleSpace(.Item(lRow + 1, 19).Text)
                ' Unit comes from column 19 and quantity from column 18 of the second row, falling
                ' back to a full-width space and "0".
                If Len(sSheetData(26)) = 0 Then
                    sSheetData(26) = "　"
                End If
                'Col.27取得
                sSheetData(27) = GetNumericString(.Item(lRow + 1, 18).Text)
                If Not IsNumeric(sSheetData(27)) Then
                    sSheetData(27) = "0"
                End If
                'Col.27（単価）の単位、（数量）の単位の取得
                sCell = .Item(lRow, 29).Text
                If sCell Like "施工*#号表" Then
                    sCell = Replace(sCell, "-", "")
                    sCell = GetNumInText(sCell)
                Else
                    sCell = ""
                End If
                ' Without a column-29 reference, line breaks in slot 25 become ordinary spaces,
                ' not the full-width spaces used in XlsToMdbUtiwake.
                If (IsNumeric(sCell)) Then
                    sSheetData(33) = sCell
                    sSheetData(34) = 6
                Else
                    sSheetData(25) = Replace(sSheetData(25), vbNewLine, " ")
                End If
                'Col.35　規格・備考
                sSheetData(35) = .Item(lRow + 2, 23).Text

                ' Slot 35 holds column 23 of the third row; a block with an empty column 0 writes
                ' nothing but still uses up a LineNo.
                If Len(sSheetData(24)) > 0 Then
                    With gclsDbWork
                        .AddNew("PdfStreamHead")
                        .AddData("ReportId", genumReport.eDaika1)
                        .AddData("ReportNo", lRepNo)
                        .AddData("LineNo", lLnNo)
                        .AddData("PageNo", lPgNo)
                        For eCol = genumCol.eMusi To 39
                            If (eCol <> genumCol.eUnit) Then
                                .AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sSheetData(eCol))))
                            Else
                                .AddData(gsColName(eCol), sSheetData(eCol))
                            End If
                        Next
                        .AddUpdate()
                    End With
                End If
                lLnNo = lLnNo + 1
                lRow = lRow + 3

                '１ページの最終行は工事名称なので１行飛ばす
                If ((lRow + 1) Mod 40 = 0) Then 'ページ完了
                    ' Detail blocks sit at offsets 3, 6, …, 36; after the twelfth, lRow is 39, and
                    ' skipping that last row brings it to 40, the next page's header.
                    lRow = lRow + 1
                End If
            Loop
        End With
        xlsSheet = Nothing

        ' Returns the pending error number, as in XlsToMdbUtiwake.
        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then Call ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function
End Class
