'****************************************************************
'**  Outline    : エクセルファイル変換用クラス                **
'****************************************************************
Public Class ExcelReportReader

    ' Column positions of this layout's row array.
    Private Enum genumCol
        ''' <summary>
        ''' The read functions loop eCol over every integer from eMusi to eTemp3. Each index 18
        ''' through 39 of the 41-slot aryItem is therefore written, not only the three named ones,
        ''' under the column name gsColName gives for it. eUnit is the one index passed on without
        ''' Trim and DeleteDoubleSpace.
        ''' </summary>
        eMusi = 18
        eUnit = 26
        eTemp3 = 39
    End Enum

'****  エクセルファイル変換用クラス  ******************************************
'****************************************************************************
'**  エクセルファイル変換用クラス: ExcelReportReader
'**
'**  機能: エクセルファイルは同じブック内に互いに関連するシートが
'**        用意されている.そのような場合に、独自の処理を行う為の
'**        囲い.
'****************************************************************************


  Dim mlCalcSheetCount As Integer


'****************************************************************************
'**  機能: エクセル１次ファイル名一覧の取得(GetFileNames)
'**  引数: sFileNames ファイル名一覧
'** 戻値: なし
'**
'**  補足: 要素１つの一覧に空文字をセットする.
'****************************************************************************
Public Sub GetFileNames(ByRef sFileNames As String())
    On Error Resume Next

    ' ReDim replaces whatever array the caller passed with a single element, and the empty string
    ' in it is the only file name this reader returns.
    ReDim sFileNames(0)
    sFileNames(0) = ""
End Sub
'****************************************************************************
'**  機能: エクセルシート名一覧の取得(GetSheetNames)
'**  引数: sSheetNames() シート名一覧
'** 戻値: なし
'**
'**  補足: sSheetNames(0) = "*"       以降すべてが処理対象になる
'****************************************************************************
Public Sub GetSheetNames(ByRef sSheetNames As String())
    On Error Resume Next

    ' As with the file list, the caller's array is replaced, here by a one-entry list holding "*".
    ReDim sSheetNames(0)
    sSheetNames(0) = "*"
End Sub

'****************************************************************************
'**  機能: ドキュメント名(sheet name)の取得(GetDocumentNames)
'**  引数: sDocumentNames ドキュメント名一覧
'** 戻値: なし
'**
'**  補足: このシート内にある固有の帳票の名前を返す.
'****************************************************************************
Public Sub GetDocumentNames(ByRef sDocumentNames As String(,))
    ' The caller's array is written into as it is and never resized. It must already reach index 1
    ' in the first dimension and every genumReport index used here in the second; any out-of-range
    ' write is skipped by On Error Resume Next.
    On Error Resume Next

    ' Row 0 holds each report type's title. Row 1 holds the numbered-title form for the two types
    ' that have one, the same strings XlsToMdbInitType stores as hName; 経費計算書 has no row-1 entry.
    sDocumentNames(0, genumReport.eUtiwake) = "経費計算書"
    sDocumentNames(0, genumReport.eDaika1) = "内訳書"
    sDocumentNames(1, genumReport.eDaika1) = "第,号内訳書"
    sDocumentNames(0, genumReport.eDaika2) = "代価表"
    sDocumentNames(1, genumReport.eDaika2) = "第,号代価表"
End Sub

'****************************************************************************
'**  機能: 読込データの初期登録(XlsToMdbInitType)
'**  引数: なし
'** 戻値: Integer
'**
'**  補足: 内訳書・代価表の見出し書式レコードを登録する
'****************************************************************************
Public Function XlsToMdbInitType() As Integer
    On Error Resume Next
    ' Two format records are written, one per numbered report type, with ReportNo, LineNo and
    ' PageNo all -1. XlsToMdbDaika relies on that -1 when it takes MAX(ReportNo) to continue
    ' numbering. Every record in this class is built by the same sequence: AddNew on the table,
    ' AddData per field, then AddUpdate.
    gclsDbWork.AddNew("PdfStreamHead")
    gclsDbWork.AddData("ReportId", genumReport.eDaika1)
    gclsDbWork.AddData("ReportNo", -1)
    gclsDbWork.AddData("LineNo", -1)
    gclsDbWork.AddData("PageNo", -1)
    gclsDbWork.AddData("Level3", "UserCodeFormat")
    gclsDbWork.AddData("hName", "第,号内訳書")
    gclsDbWork.AddUpdate()

    gclsDbWork.AddNew("PdfStreamHead")
    gclsDbWork.AddData("ReportId", genumReport.eDaika2)
    gclsDbWork.AddData("ReportNo", -1)
    gclsDbWork.AddData("LineNo", -1)
    gclsDbWork.AddData("PageNo", -1)
    gclsDbWork.AddData("Level3", "UserCodeFormat")
    gclsDbWork.AddData("hName", "第,号代価表")
    gclsDbWork.AddUpdate()
End Function
'****************************************************************************
'**  機能: エクセルデータの読込(XlsToMdb)
'**  引数: xlsBook  エクセルブック
'**        sSheetName シートファイル名
'** 戻値: Integer
'**
'**  補足: 読込ロジック
'**
'**   履歴: 1998/09/01 先頭に、エクセルのアンマッチコードを実体参照
'**                   コードに変換.
'****************************************************************************
Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer
    ' A statement that fails anywhere in this function is skipped and execution goes on; the error
    ' stays in Err for the checks at the end.
    On Error Resume Next

    Dim lRetc As Integer

    ' Two Unicode characters, given by code point, are replaced with plain text in the named sheet
    ' before any reader runs, so the stored text holds "m3" and "L" in their place.
    ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), &H33A5, "m3")
    ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), &H2113, "L")

    '1シートのプログレス%計算
    Dim lMsgStart As Integer
    Dim lMsgEnd As Integer

    ' Each call gets a band of the 0 to 100 progress range from mlCalcSheetCount, the number of
    ' sheets already handled. With three sheets Int(100 / 3) is 33, giving 0 to 33, 33 to 66 and
    ' 66 to 99. lMsgEnd becomes 100 only when the counter already equals the sheet count.
    lMsgStart = Int(100 / xlsBook.Sheets.Count) * mlCalcSheetCount

    If mlCalcSheetCount = xlsBook.Sheets.Count Then
        lMsgEnd = 100
    Else
        lMsgEnd = Int(100 / xlsBook.Sheets.Count) * (mlCalcSheetCount + 1)
    End If

    ' The counter lives on the instance, so the bands only come out as traced above when XlsToMdb
    ' is called once per sheet, in order, on one instance per book.
    mlCalcSheetCount = mlCalcSheetCount + 1

    '読込関数へ
    If sSheetName = "経費計算" Then
        ' Dispatch is by exact sheet name: "経費計算" and "内訳書" have their own readers. Any other name
        ' goes to XlsToMdbDaika, which itself ignores a sheet whose cell at row 0, column 8 is not
        ' "代価表".
        lRetc = XlsToMdbKeihi(xlsBook, "経費計算書を読込中...", "3/4", lMsgStart, lMsgEnd)
    Else
        If sSheetName = "内訳書" Then
            lRetc = XlsToMdbUtiwake(xlsBook, "内訳書を読込中...", "3/4", lMsgStart, lMsgEnd)
        Else
            lRetc = XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStart, lMsgEnd)
        End If
    End If

    ' The result is the reader's own return value: its Err.Number at the end, which the reader has
    ' already shown and cleared when nonzero.
    XlsToMdb = lRetc

    ' Any error still set here is shown once and then cleared, so the next sheet's call starts
    ' with Err at zero.
    If Err.Number <> 0 Then
        ShowError()
    End If
    If Err.Number <> 0 Then
        Err.Clear()
    End If
End Function
'****************************************************************************
'**
'**  機能: 読込関数(XlsToMdbKeihi)
'**  引数: xlsBook          エクセルブック
'**        sMsg1,sMsg2      メッセージ
'**        lMsgStart,lMsgEnd メッセージ１〜１００の数値
'** 戻値: Integer
'**
'**  補足: 共通になれる関数は別にモジュールに保存する.
'**
'**  履歴: 1998/05/18 Case 文の条件比較に定数ではなく、変数を定義した
'****************************************************************************
Private Function XlsToMdbKeihi(ByRef xlsBook As C1.C1Excel.C1XLBook, sMsg1 As String, sMsg2 As String,
                               lMsgStart As Integer, lMsgEnd As Integer) As Integer
    On Error Resume Next

    '当該シートのオープン
    Dim xlsSheet As C1.C1Excel.XLSheet

    '変数定義
    Dim lRowExcel As Integer
    Dim lRows As Integer

    ' Slots run 0 to 40, and only 18 through 39 are ever stored. The loop clears the array for
    ' each row pair, so nothing carries over between items.
    Dim aryItem(40) As String

    Dim eCol As genumCol
    Dim lMitPage As Integer
    Dim lMitSub As Integer
    Dim sMitumori As String

    Dim asRenban() As String
    Dim ii As Integer
    Dim lWork As Integer

    '進捗
    gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

    '当該シートのセット
    xlsSheet = xlsBook.Sheets("経費計算")

    With xlsSheet
        lRows = .Rows.Count

        lMitPage = 1
        lMitSub = 1

        ' Items start at zero-based row 3, and each item spans the two rows lRowExcel and
        ' lRowExcel + 1, whose texts are joined with a space per column. ReportNo is fixed at 1
        ' for this sheet, while lMitPage and lMitSub count from 1.
        lRowExcel = 3
        ' The loop ends when the pair start reaches the sheet's row count, or earlier through
        ' word_end.
        Do While lRowExcel < lRows

            'レイアウト
            If InStr(Replace(.Item(lRowExcel, 2).Text & .Item(lRowExcel + 1, 2).Text, " ", ""),
                     "共通仮設費") > 0 Then
                ' Once column 2 of a pair, with spaces removed, contains 共通仮設費, reading stops:
                ' that pair and every row below it are left out.
                GoTo word_end
            End If

            '配列のクリア
            Array.Clear(aryItem, 0, aryItem.Length)

            'データ設定
            aryItem(18) = "0"
            aryItem(19) = "0"

            ' Columns 18, 19 and 27 through 34 start as "0", so a pair that leaves them unset
            ' stores zero rather than empty text; 27, 33 and 34 may be overwritten below.
            aryItem(27) = "0"
            aryItem(28) = "0"
            aryItem(29) = "0"
            aryItem(30) = "0"
            aryItem(31) = "0"
            aryItem(32) = "0"

            aryItem(33) = "0"
            aryItem(34) = "0"

            ' Column 1 takes priority. A pair with text there fills only aryItem(21) and leaves
            ' aryItem(24) empty, so the check further down does not write it. Column 2 is read
            ' only when column 1 is blank in both rows.
            If .Item(lRowExcel, 1).Text & .Item(lRowExcel + 1, 1).Text <> "" Then
                aryItem(21) = Trim(.Item(lRowExcel, 1).Text & " " & .Item(lRowExcel + 1, 1).Text)
            Else
                If .Item(lRowExcel, 2).Text & .Item(lRowExcel + 1, 2).Text <> "" Then
                    aryItem(24) = Trim(.Item(lRowExcel, 2).Text & " " & .Item(lRowExcel + 1, 2).Text)
                End If
            End If

            ' The spaced-out heading text is stored in its unspaced form; any other name is kept
            ' as read.
            Select Case aryItem(24)
                Case "直  接  工  事  費"
                    aryItem(24) = "直接工事費"
                Case Else

            End Select

            aryItem(25) = Trim(.Item(lRowExcel, 3).Text & " " & .Item(lRowExcel + 1, 3).Text)

            ' Column 4 is taken from the second row only and, being eUnit, is not passed through
            ' DeleteDoubleSpace when stored.
            aryItem(26) = Trim(.Item(lRowExcel + 1, 4).Text)

            ' Column 6 of the second row goes through ThatsNullNum before being stored as text.
            aryItem(27) = CType(ThatsNullNum(.Item(lRowExcel + 1, 6).Text), String)

            '参照内訳書
            sMitumori = Trim(.Item(lRowExcel + 1, 15).Text)
            ' Column 15 names the referenced sheet, and * accepts any text between 第 and 号. A
            ' 代価表 number is coded as the 代価表 headings are, e.g. "第3-12号代価表" gives 312.
            If sMitumori Like "第*号内訳書" Then
                ' A 内訳書 reference keeps the number GetNumInText takes from the text and sets
                ' aryItem(34) to 6. A 代価表 reference sets it to 7, and text matching neither leaves
                ' both at "0".
                sMitumori = CType(GetNumInText(sMitumori), String)
                aryItem(33) = sMitumori
                aryItem(34) = CType(6, String)
            Else
                If sMitumori Like "第*号代価表" Then
                    ' The text between 第 and 号 is split on "-", and numeric parts are weighted by
                    ' powers of 100 from the right. A, B and C add 10000, 20000 and 30000 wherever
                    ' they sit, and any other text adds nothing, so "第A-5号代価表" gives 5 + 10000 =
                    ' 10005.
                    asRenban = Split(Mid(sMitumori, 2, InStr(sMitumori, "号") - 2), "-")
                    lWork = 0
                    For ii = UBound(asRenban) To 0 Step -1
                        If IsNumeric(asRenban(ii)) Then
                            lWork = lWork + (CType(ThatsNullNum(asRenban(ii)), Double) * (100 ^ Math.Abs(ii - UBound(asRenban))))
                        Else
                            Select Case asRenban(ii)
                                Case "A"
                                    lWork = lWork + 10000
                                Case "B"
                                    lWork = lWork + 20000
                                Case "C"
                                    lWork = lWork + 30000
                            End Select
                        End If
                    Next
                    aryItem(33) = CType(lWork, String)
                    aryItem(34) = CType(7, String)
                End If
            End If
            ' This sheet has nothing for column 35, so it is stored empty.
            aryItem(35) = ""

            ' Only pairs with a name in aryItem(24) become records, all under ReportId eUtiwake
            ' and ReportNo 1.
            If aryItem(24) <> "" Then

                gclsDbWork.AddNew("PdfStreamHead")
                gclsDbWork.AddData("ReportId", genumReport.eUtiwake)
                gclsDbWork.AddData("ReportNo", 1)
                gclsDbWork.AddData("LineNo", lMitSub)
                gclsDbWork.AddData("PageNo", lMitPage)

                ' aryItem is indexed by enum value from eMusi through eTemp3, so those values
                ' must stay within 0 to 40. Only eUnit is stored as read; every other column goes
                ' through Trim and DeleteDoubleSpace.
                For eCol = genumCol.eMusi To genumCol.eTemp3
                    If eCol = genumCol.eUnit Then
                        gclsDbWork.AddData(gsColName(eCol), aryItem(eCol))
                    Else
                        gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(aryItem(eCol))))
                    End If
                Next

                gclsDbWork.AddUpdate()
            End If

            ' lMitSub rises for every pair, stored or not, and is never reset on this sheet.
            ' LineNo therefore has gaps for skipped pairs and keeps counting across pages.
            lMitSub = lMitSub + 1
            lRowExcel = lRowExcel + 2

            ' 32-row pages whose items start at row 3: the pair at row 29 is a page's last, and
            ' row 31 steps on to row 35, row 3 of the next page.
            If (lRowExcel + 1) Mod 32 = 0 Then
                ' Rows 3 to 29 give each page 14 pairs.
                lMitPage = lMitPage + 1
                lRowExcel = lRowExcel + 4
            End If

        Loop
' word_end sits inside the With block, so the early exit still runs the release and error handling
' below.
word_end:


    End With
    xlsSheet = Nothing

    ' The return value is the error number left in Err after the loop, 0 when nothing failed; the
    ' check below shows and clears it.
    XlsToMdbKeihi = Err.Number

    If Err.Number <> 0 Then
        ShowError()
    End If
    If Err.Number <> 0 Then
        Err.Clear()
    End If
End Function
'****************************************************************************
'**
'**  機能: 読込関数(XlsToMdbUtiwake)
'**  引数: xlsBook          エクセルブック
'**        sMsg1,sMsg2      メッセージ
'**        lMsgStart,lMsgEnd メッセージ１〜１００の数値
'** 戻値: Integer
'**
'**  補足: 共通になれる関数は別にモジュールに保存する.
'**
'**  履歴: 1998/05/18 Case 文の条件比較に定数ではなく、変数を定義した
'****************************************************************************
Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, sMsg1 As String, sMsg2 As String,
                                 lMsgStart As Integer, lMsgEnd As Integer) As Integer
    On Error Resume Next

    '当該シートのオープン
    Dim xlsSheet As C1.C1Excel.XLSheet

    '変数定義
    Dim lRowExcel As Integer
    Dim lRows As Integer
    Dim lMitPage As Integer

    Dim aryItem(40) As String

    Dim lReportNo As Integer
    Dim eCol As genumCol
    Dim lMitSub As Integer

    Dim sBefore As String

    Dim sNo As String

    Dim asRenban() As String
    Dim ii As Integer

    '進捗
    gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

    '当該シートのセット
    xlsSheet = xlsBook.Sheets("内訳書")

    With xlsSheet
        lRows = .Rows.Count

        lMitPage = 1
        lMitSub = 1
        ' The sheet is read in 42-row pages from row 0: rows 0 to 6 form a page heading, and
        ' detail pairs start at row 7. Because row 0 is a page start, the heading branch runs
        ' before any detail pair.
        lRowExcel = 0
        sBefore = ""

        lReportNo = 0
        Do While lRowExcel < lRows

            If lRowExcel Mod 42 = 0 Then
                ' The progress value is the band start plus the share of rows passed. In a 33 to
                ' 66 band at row 84 of 420 rows, Int(84 / 420 * 33) is 6, giving 39.
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowExcel / lRows * (lMsgEnd - lMsgStart)) + lMsgStart)

                '配列のクリア
                Array.Clear(aryItem, 0, aryItem.Length)

                'データ設定
                aryItem(18) = "0"
                aryItem(19) = "0"

                aryItem(27) = "0"
                aryItem(28) = "0"
                aryItem(29) = "0"
                aryItem(30) = "0"
                aryItem(31) = "0"
                aryItem(32) = "0"

                aryItem(33) = "0"
                ' For the heading record aryItem(34) is 6, and aryItem(33) holds the number from
                ' row 0, column 3, which also decides below whether this page starts a new report.
                aryItem(34) = CType(6, String)

                ' Heading fields come from fixed cells: row 2, column 1 for aryItem(24), and row
                ' 4, columns 19 and 18 for aryItem(26) and aryItem(27).
                aryItem(24) = .Item(lRowExcel + 2, 1).Text
                aryItem(26) = .Item(lRowExcel + 4, 19).Text

                aryItem(27) = CType(ThatsNullNum(.Item(lRowExcel + 4, 18).Text), String)

                aryItem(33) = CType(ThatsNullNum(.Item(lRowExcel + 0, 3).Text), String)

                ' A page whose number equals the previous page's continues that report: only the
                ' page count rises, no heading record is written, and lMitSub keeps counting. A
                ' different number opens a new report: lReportNo rises, lMitSub restarts at 1, and
                ' a heading record with LineNo 0 is stored.
                If sBefore = aryItem(33) Then
                    lMitPage = lMitPage + 1
                Else
                    lMitPage = lMitPage + 1

                    lReportNo = lReportNo + 1
                    lMitSub = 1

                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eDaika1)
                    gclsDbWork.AddData("ReportNo", lReportNo)
                    gclsDbWork.AddData("LineNo", 0)
                    gclsDbWork.AddData("PageNo", lMitPage)

                    For eCol = genumCol.eMusi To genumCol.eTemp3
                        If eCol = genumCol.eUnit Then
                            gclsDbWork.AddData(gsColName(eCol), aryItem(eCol))
                        Else
                            gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(aryItem(eCol))))
                        End If
                    Next

                    gclsDbWork.AddUpdate()

                    sBefore = aryItem(33)
                End If

                ' This skips the heading rows so the pair read below starts at row 7 of the page.
                lRowExcel = lRowExcel + 7

            End If

            '配列のクリア
            Array.Clear(aryItem, 0, aryItem.Length)

            'データ設定
            aryItem(18) = "0"
            aryItem(19) = "0"

            aryItem(27) = "0"
            aryItem(28) = "0"
            aryItem(29) = "0"
            aryItem(30) = "0"
            aryItem(31) = "0"
            aryItem(32) = "0"

            aryItem(33) = "0"
            aryItem(34) = "0"
            ' Detail pairs use columns 3 and 5 from both rows, and columns 8 and 10 from the
            ' second row only.
            aryItem(24) = Trim(.Item(lRowExcel, 3).Text & " " & .Item(lRowExcel + 1, 3).Text)
            aryItem(25) = Trim(.Item(lRowExcel, 5).Text & " " & .Item(lRowExcel + 1, 5).Text)

            aryItem(26) = Trim(.Item(lRowExcel + 1, 8).Text)
            aryItem(27) = CType(ThatsNullNum(.Item(lRowExcel + 1, 10).Text), String)

            'issues:e2558 エクセルの空白が原因で対象行にコード付けがされていないので
            'すべての行に振られていないコードを消しておく。
            Select Case Trim(.Item(lRowExcel + 1, 21).Text)
                Case "号内訳書"
                    ' Column 21 of the second row says what the reference is, and column 19 holds
                    ' its number. A 内訳書 reference stores the number GetNumInText returns with
                    ' aryItem(34) set to 6; other text in column 21 leaves both at "0".
                    sNo = CType(GetNumInText(.Item(lRowExcel + 1, 19).Text), String)

                    aryItem(33) = sNo
                    aryItem(34) = CType(6, String)
                Case "号代価表"
                    ' Column 19 already holds just the number part, so it is split directly with
                    ' the same base-100 and letter weights as the 経費計算 reader: "3-12" gives 312,
                    ' and aryItem(34) becomes 7.
                    asRenban = Split(Trim(.Item(lRowExcel + 1, 19).Text), "-")

                    Dim lWork As Integer
                    lWork = 0
                    For ii = UBound(asRenban) To 0 Step -1
                        If IsNumeric(asRenban(ii)) Then
                            lWork = lWork + (CType(ThatsNullNum(asRenban(ii)), Double) * (100 ^ Math.Abs(ii - UBound(asRenban))))
                        Else
                            Select Case asRenban(ii)
                                Case "A"
                                    lWork = lWork + 10000
                                Case "B"
                                    lWork = lWork + 20000
                                Case "C"
                                    lWork = lWork + 30000
                            End Select
                        End If
                    Next
                    aryItem(33) = CType(lWork, String)
                    aryItem(34) = CType(7, String)


                Case Else

            End Select

            ' Column 35 comes from column 21 of the first row, while the reference type above is
            ' read from the second row.
            aryItem(35) = .Item(lRowExcel, 21).Text

            ' A pair is stored when either column 3 or column 5 has text, under the current
            ' lReportNo and the page count at the time.
            If aryItem(24) & aryItem(25) <> "" Then

                gclsDbWork.AddNew("PdfStreamHead")
                gclsDbWork.AddData("ReportId", genumReport.eDaika1)
                gclsDbWork.AddData("ReportNo", lReportNo)
                gclsDbWork.AddData("LineNo", lMitSub)
                gclsDbWork.AddData("PageNo", lMitPage)

                For eCol = genumCol.eMusi To genumCol.eTemp3
                    If eCol = genumCol.eUnit Then
                        gclsDbWork.AddData(gsColName(eCol), aryItem(eCol))
                    Else
                        gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(aryItem(eCol))))
                    End If
                Next

                gclsDbWork.AddUpdate()
            End If

            ' lMitSub counts every pair, stored or not, so a blank pair still uses up a line
            ' number.
            lMitSub = lMitSub + 1
            lRowExcel = lRowExcel + 2
            ' Detail pairs sit on rows 7, 9 and so on up to 39. After row 39 the offset is 41, and
            ' one more row reaches the next page at 42. That gives 17 detail pairs per page. The
            ' page number is raised at the next page's heading.
            If lRowExcel Mod 42 = 41 Then
                lRowExcel = lRowExcel + 1
                ' Progress is refreshed at each page end with the same band formula used at the
                ' heading.
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowExcel / lRows * (lMsgEnd - lMsgStart)) + lMsgStart)
            End If

        Loop


    End With
    xlsSheet = Nothing

    XlsToMdbUtiwake = Err.Number

    If Err.Number <> 0 Then
        ShowError()
    End If
    If Err.Number <> 0 Then
        Err.Clear()
    End If
End Function
'****************************************************************************
'**
'**  機能: 読込関数(XlsToMdbDaika)
'**  引数: xlsBook          エクセルブック
'**        sSheetName       読込シート名
'**        sMsg1,sMsg2      メッセージ
'**        lMsgStart,lMsgEnd メッセージ１〜１００の数値
'** 戻値: Integer
'**
'**  補足: 共通になれる関数は別にモジュールに保存する.
'**
'**  履歴: 1998/05/07 for break文の前にmitSub,mitPage をカウントアップした
'**        1998/05/18 Case 文の条件比較に定数ではなく、変数を定義した
'**        2000/10/11 代価表Sub-CodeをaryItem(34)にセットするように処理追加
'**        2008/09/24 LpSum式Verup
'****************************************************************************
Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String, sMsg1 As String, sMsg2 As String,
                               lMsgStart As Integer, lMsgEnd As Integer) As Integer
    On Error Resume Next

    '当該シートのオープン
    Dim xlsSheet As C1.C1Excel.XLSheet

    '変数定義
    Dim lRowExcel As Integer
    Dim lRows As Integer
    Dim lMitPage As Integer

    Dim aryItem(40) As String

    Dim lReportNo As Integer
    Dim eCol As genumCol
    Dim lMitSub As Integer

    Dim sBefore As String

    Dim sNo As String

    Dim asRenban() As String
    Dim ii As Integer

    '進捗
    gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

    '当該シートのセット
    xlsSheet = xlsBook.Sheets(sSheetName)

    With xlsSheet
        ' A sheet whose row 0, column 8 does not read "代価表" jumps to word_end, past the return
        ' assignment and error checks. The function then returns 0 and writes nothing.
        If .Item(0, 8).Text <> "代価表" Then GoTo word_end

        lRows = .Rows.Count

        lMitPage = 1
        lMitSub = 1
        lRowExcel = 0
        sBefore = ""

        ' ReportNo carries on from the highest unit-price report already stored, so several
        ' unit-price sheets in one book are numbered one after another. If only the format record
        ' from XlsToMdbInitType is present, the maximum is -1 and numbering starts at 1.
        lReportNo = Convert.ToInt32(gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika2))
        If lReportNo = -1 Then
            lReportNo = 0
        End If

        Do While lRowExcel < lRows

            ' This is true exactly when lRowExcel is a multiple of 42, so each 42-row page begins
            ' with this heading block.
            If (lRowExcel + 1) Mod 42 = 1 Then
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowExcel / lRows * (lMsgEnd - lMsgStart)) + lMsgStart)

                '配列のクリア
                Array.Clear(aryItem, 0, aryItem.Length)

                'データ設定
                aryItem(18) = "0"
                aryItem(19) = "0"

                aryItem(27) = "0"
                aryItem(28) = "0"
                aryItem(29) = "0"
                aryItem(30) = "0"
                aryItem(31) = "0"
                aryItem(32) = "0"

                aryItem(33) = "0"
                aryItem(34) = CType(7, String)

                ' aryItem(24) and aryItem(25) each join rows 1 and 2 of the page, in columns 1 and
                ' 3; aryItem(26) and aryItem(27) come from row 4, columns 19 and 18.
                aryItem(24) = Trim(.Item(lRowExcel + 1, 1).Text & " " & .Item(lRowExcel + 2, 1).Text)
                aryItem(25) = Trim(.Item(lRowExcel + 1, 3).Text & " " & .Item(lRowExcel + 2, 3).Text)
                aryItem(26) = .Item(lRowExcel + 4, 19).Text

                aryItem(27) = CType(ThatsNullNum(.Item(lRowExcel + 4, 18).Text), String)

                '033:見出し0101-0000
                asRenban = Split(Trim(.Item(lRowExcel + 0, 3).Text), "-")
                Dim lWork As Integer
                lWork = 0
                For ii = UBound(asRenban) To 0 Step -1
                    If IsNumeric(asRenban(ii)) Then
                        lWork = lWork + (CType(ThatsNullNum(asRenban(ii)), Double) * (100 ^ Math.Abs(ii - UBound(asRenban))))
                    Else
                        Select Case asRenban(ii)
                            Case "A"
                                lWork = lWork + 10000
                            Case "B"
                                lWork = lWork + 20000
                            Case "C"
                                lWork = lWork + 30000
                        End Select
                    End If
                Next
                aryItem(33) = CType(lWork, String)

                ' A new ReportNo and a heading record with LineNo 0 are written only when the
                ' encoded number differs from the previous page. A continuation page of the same
                ' report keeps lReportNo and lMitSub, so line numbers run on across pages.
                If sBefore = aryItem(33) Then
                    lMitPage = lMitPage + 1

                Else
                    lMitPage = lMitPage + 1

                    lReportNo = lReportNo + 1
                    lMitSub = 1

                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eDaika2)
                    gclsDbWork.AddData("ReportNo", lReportNo)
                    gclsDbWork.AddData("LineNo", 0)
                    gclsDbWork.AddData("PageNo", lMitPage)

                    For eCol = genumCol.eMusi To genumCol.eTemp3
                        If eCol = genumCol.eUnit Then
                            gclsDbWork.AddData(gsColName(eCol), aryItem(eCol))
                        Else
                            gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(aryItem(eCol))))
                        End If
                    Next

                    gclsDbWork.AddUpdate()

                    sBefore = aryItem(33)
                End If

                ' As on the 内訳書 sheet, rows 0 to 6 are the heading and detail pairs start at row
                ' 7.
                lRowExcel = lRowExcel + 7

            End If

            '配列のクリア
            Array.Clear(aryItem, 0, aryItem.Length)

            'データ設定
            aryItem(18) = "0"
            aryItem(19) = "0"

            aryItem(27) = "0"
            aryItem(28) = "0"
            aryItem(29) = "0"
            aryItem(30) = "0"
            aryItem(31) = "0"
            aryItem(32) = "0"

            aryItem(33) = "0"
            aryItem(34) = "0"

            ' Detail pairs share the 内訳書 layout: columns 3 and 5 from both rows, 8 and 10 from the
            ' second row, 19 and 21 for the reference, and column 21 of the first row for column
            ' 35.
            aryItem(24) = Trim(.Item(lRowExcel, 3).Text & " " & .Item(lRowExcel + 1, 3).Text)
            aryItem(25) = Trim(.Item(lRowExcel, 5).Text & " " & .Item(lRowExcel + 1, 5).Text)

            aryItem(26) = Trim(.Item(lRowExcel + 1, 8).Text)
            aryItem(27) = CType(ThatsNullNum(.Item(lRowExcel + 1, 10).Text), String)

            'issues:e2558 エクセルの空白が原因で対象行にコード付けがされていないので
            'すべての行に振られていないコードを消しておく。
            Select Case Trim(.Item(lRowExcel + 1, 21).Text)
                Case "号内訳書"
                    ' References are handled as in the 内訳書 reader: a 内訳書 reference stores
                    ' GetNumInText's number with 6, a 代価表 reference stores the base-100 code with
                    ' 7, and anything else leaves both at "0".
                    sNo = CType(GetNumInText(.Item(lRowExcel + 1, 19).Text), String)

                    aryItem(33) = sNo
                    aryItem(34) = CType(6, String)
                Case "号代価表"
                    asRenban = Split(Trim(.Item(lRowExcel + 1, 19).Text), "-")

                    Dim lWork As Integer
                    lWork = 0
                    For ii = UBound(asRenban) To 0 Step -1
                        If IsNumeric(asRenban(ii)) Then
                            lWork = lWork + (CType(ThatsNullNum(asRenban(ii)), Double) * (100 ^ Math.Abs(ii - UBound(asRenban))))
                        Else
                            Select Case asRenban(ii)
                                Case "A"
                                    lWork = lWork + 10000
                                Case "B"
                                    lWork = lWork + 20000
                                Case "C"
                                    lWork = lWork + 30000
                            End Select
                        End If
                    Next
                    aryItem(33) = CType(lWork, String)
                    aryItem(34) = CType(7, String)

                Case Else

            End Select

            aryItem(35) = .Item(lRowExcel, 21).Text

            ' A pair is stored when column 3 or column 5 has text, under ReportId eDaika2 and the
            ' current report's lReportNo.
            If aryItem(24) & aryItem(25) <> "" Then

                gclsDbWork.AddNew("PdfStreamHead")
                gclsDbWork.AddData("ReportId", genumReport.eDaika2)
                gclsDbWork.AddData("ReportNo", lReportNo)
                gclsDbWork.AddData("LineNo", lMitSub)
                gclsDbWork.AddData("PageNo", lMitPage)

                For eCol = genumCol.eMusi To genumCol.eTemp3
                    If eCol = genumCol.eUnit Then
                        gclsDbWork.AddData(gsColName(eCol), aryItem(eCol))
                    Else
                        gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(aryItem(eCol))))
                    End If
                Next

                gclsDbWork.AddUpdate()
            End If

            lMitSub = lMitSub + 1
            lRowExcel = lRowExcel + 2

            'bug-fix:第99号代価表の最後に見出し行のみ印刷された行があってしまっていた
            ' The page number is raised at the next page's heading.
            If (lRowExcel + 1) Mod 42 = 36 Then
                ' Detail pairs fill rows 7 to 33 of a page, 14 in all. When the next pair would
                ' begin at row 35 of the page, adding 7 skips rows 35 to 41 and lands on row 42,
                ' the next page's heading.
                lRowExcel = lRowExcel + 7
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowExcel / lRows * (lMsgEnd - lMsgStart)) + lMsgStart)
            ElseIf (lRowExcel Mod 42 = 0) Then
                lRowExcel = lRowExcel + 1
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowExcel / lRows * (lMsgEnd - lMsgStart)) + lMsgStart)
            End If


        Loop

    End With
    xlsSheet = Nothing

    ' The return value follows the same rule as the other readers: the error number left after the
    ' loop, shown and cleared below.
    XlsToMdbDaika = Err.Number

    If Err.Number <> 0 Then
        ShowError()
    End If
    If Err.Number <> 0 Then
        Err.Clear()
    End If
word_end:
End Function
'****************************************************************************
'**  機能: 変数の初期化(Class_Initialize)
'**
'**  機能: クラス内の変数初期化処理関数であり、クラス内の変数を変更する
'**        場合はここを変更する.
'****************************************************************************
Private Sub Class_Initialize_Renamed()
    ' mlCalcSheetCount is reset only here, so the progress bands in XlsToMdb start again from 0
    ' only with a new instance.
    mlCalcSheetCount = 0
End Sub
Public Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
End Sub
End Class
