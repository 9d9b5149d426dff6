' Imports a workbook into database rows one sheet at a time. XlsToMdb takes a named sheet and
' picks a reader by the sheet name or by the title text in column 9 of row 1 or 2. Each reader
' walks the sheet two rows per item, fills a 41-slot string array and passes it to SaveDBLineData.
' XlsToMdbInitType writes two PdfStreamHead rows with ReportNo -1, and the 内訳書 and 代価表 readers
' number new tables from MAX(ReportNo) for their report id. The mlCalcSheetCount field gives each
' sheet its slice of the 0-100 progress range, and XlsToMdb and the readers run under On Error
' Resume Next, so a failing read is passed over.
Option Strict Off
Option Explicit On


Public Class ExcelReportImporter

    ''' <summary>
    ''' Number of XlsToMdb calls made on this instance; it decides which progress slice the current
    ''' sheet gets.
    ''' </summary>
    Private mlCalcSheetCount As Integer

    ''' <summary>
    ''' 処理するエクセルファイル名を取得する
    ''' </summary>
    ''' <param name="sFileNames"></param>
    ''' <remarks></remarks>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        ' Always hands back a new one-element array holding an empty string, replacing whatever
        ' array the caller passed by reference.
        On Error Resume Next
        ReDim sFileNames(0)

        sFileNames(0) = ""
    End Sub

    ''' <summary>
    ''' 処理するシート名を取得する
    ''' </summary>
    ''' <param name="sSheetNames"></param>
    ''' <remarks></remarks>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        ' Hands back a new one-element array holding "*", replacing the caller's array.
        On Error Resume Next
        ReDim sSheetNames(0)

        sSheetNames(0) = "*"
    End Sub

    ''' <summary>
    ''' エクセルファイル内の文書名を取得する
    ''' </summary>
    ''' <param name="sDocumentNames"></param>
    ''' <remarks></remarks>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        ' Fills fixed slots of an array the caller has already sized: index 0 of the first
        ' dimension holds the plain title for each report id, and index 1 holds the numbered form,
        ' only for eDaika1 and eDaika2. The array is not resized here, so its bounds must cover
        ' index 1 and each report id used; an out-of-range store raises an error that On Error
        ' Resume Next passes over.
        On Error Resume Next

        sDocumentNames(0, genumReport.eUtiwake) = "経費計算書"
        sDocumentNames(0, genumReport.eDaika1) = "内訳書"
        sDocumentNames(1, genumReport.eDaika1) = "第,号内訳書"
        sDocumentNames(0, genumReport.eDaika2) = "代価表"
        sDocumentNames(1, genumReport.eDaika2) = "第,号代価表"
    End Sub

    ''' <summary>
    ''' XLSからMDBにデータコピーをする場合，まず最初に初期化処理を行う
    ''' </summary>
    ''' <remarks></remarks>
    Public Function XlsToMdbInitType() As Integer
        ' Writes one PdfStreamHead row for eDaika1 and then one for eDaika2, each through AddNew,
        ' AddData and AddUpdate. ReportNo is -1, so when these are the only rows the readers'
        ' MAX(ReportNo) lookup yields -1, which they map to 0, and their first table gets ReportNo
        ' 1. No return value is set, so the function returns 0.
        Call gclsDbWork.AddNew("PdfStreamHead")
        Call gclsDbWork.AddData("ReportId", genumReport.eDaika1)
        Call gclsDbWork.AddData("ReportNo", -1)
        Call gclsDbWork.AddData("LineNo", -1)
        Call gclsDbWork.AddData("PageNo", -1)
        Call gclsDbWork.AddData("Level3", "UserCodeFormat")
        Call gclsDbWork.AddData("hName", "第,号内訳書") 'UserCodeFormatを「第,号内訳書」で上書き
        Call gclsDbWork.AddUpdate()
        Call gclsDbWork.AddNew("PdfStreamHead")
        Call gclsDbWork.AddData("ReportId", genumReport.eDaika2)
        Call gclsDbWork.AddData("ReportNo", -1)
        Call gclsDbWork.AddData("LineNo", -1)
        Call gclsDbWork.AddData("PageNo", -1)
        Call gclsDbWork.AddData("Level3", "UserCodeFormat")
        Call gclsDbWork.AddData("hName", "第,号代価表") 'UserCodeFormatを「第,号代価表」で上書き
        Call gclsDbWork.AddUpdate()
    End Function

    ''' <summary>
    ''' エクセルファイル内のシートごとに処理
    ''' </summary>
    ''' <param name="xlsBook"></param>
    ''' <param name="sSheetName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer
        ' Stays 0 when the sheet matches none of the branches below, so a sheet with an
        ' unrecognised title is read by no reader and returns 0.
        Dim lRetc As Integer
        Dim lMsgStart As Integer
        Dim lMsgEnd As Integer

        On Error Resume Next

        ' Both code points are replaced by the given text before any cell is read, so every reader
        ' sees the replaced text.
        Call ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), &H33A5, "m3")
        Call ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), &H2113, "L")

        ' Each sheet gets an equal slice of 0-100 for progress. With 4 sheets, the third call gets
        ' 50 to 75. Int truncates, so with 3 sheets the slices are 0-33, 33-66 and 66-100.
        lMsgStart = Int(100 / xlsBook.Sheets.Count) * mlCalcSheetCount
        ' Comparing with Sheets.Count - 1 assumes one call per sheet of this book.
        If mlCalcSheetCount = xlsBook.Sheets.Count - 1 Then
            lMsgEnd = 100
        Else
            lMsgEnd = Int(100 / xlsBook.Sheets.Count) * (mlCalcSheetCount + 1)
        End If
        ' The counter is set to 0 only in the constructor, so it keeps counting across books
        ' handled by the same instance.
        mlCalcSheetCount = mlCalcSheetCount + 1

        ' The 費目 sheet is chosen by its name. Other sheets are chosen by column 9 with spaces
        ' removed: row 1 is checked for 内訳書, then rows 1 and 2 are checked for 代価表.
        If (sSheetName = "費目") Then
            lRetc = XlsToMdbKeihi(xlsBook, "経費計算書を読込中...", "3/4", lMsgStart, lMsgEnd)
        Else
            If Replace(xlsBook.Sheets(sSheetName)(1, 9).Text, " ", "") = "内訳書" Then
                lRetc = XlsToMdbUtiwake(xlsBook, sSheetName, "内訳書を読込中...", "3/4", lMsgStart, lMsgEnd)
            Else
                If Replace(xlsBook.Sheets(sSheetName)(1, 9).Text, " ", "") = "代価表" Then
                    lRetc = XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStart, lMsgEnd)
                Else
                    If Replace(xlsBook.Sheets(sSheetName)(2, 9).Text, " ", "") = "代価表" Then
                        lRetc = XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStart, lMsgEnd)
                    End If
                End If
            End If
        End If

        ' Runs after every sheet for both report ids, whichever reader ran, and also when none
        ' ran.
        Call SetMdbStreamHeadUpperStand(genumReport.eDaika1)
        Call SetMdbStreamHeadUpperStand(genumReport.eDaika2)

        XlsToMdb = lRetc

        ' The readers show and clear their own errors before returning, so these checks catch only
        ' errors raised by this method's own lines.
        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()
    End Function

    ''' <summary>
    ''' 経費計算書の処理
    ''' </summary>
    ''' <param name="xlsBook">エクセルブックへの参照</param>
    ''' <param name="sMsg1"></param>
    ''' <param name="sMsg2"></param>
    ''' <param name="lMsgStart"></param>
    ''' <param name="lMsgEnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function XlsToMdbKeihi(ByRef xlsBook As C1.C1Excel.C1XLBook _
                                        , ByVal sMsg1 As String, ByVal sMsg2 As String _
                                        , ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer

        Dim xlsSheet As C1.C1Excel.XLSheet

        Dim lRowExcelCount As Integer
        Dim lRowExcel As Integer

        ' Holds one output record. Only slots 18 to 35 are written, and the array is cleared
        ' before each record so no value carries over from the previous item.
        Dim asStream(40) As String

        On Error Resume Next

        Call gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        ' The sheet name is fixed here, so the name XlsToMdb received is not used by this reader.
        xlsSheet = xlsBook.Sheets("費目")

        Dim lPageNo As Integer
        Dim lLineNo As Integer
        Dim sReference As String
        Dim ii As Integer
        Dim asWork1() As String
        Dim lWork As Integer

        With xlsSheet
            lRowExcelCount = .Rows.Count
            lPageNo = 1
            lLineNo = 1

            lRowExcel = 2
            ' Each item spans lRowExcel and lRowExcel + 1. The loop stops three rows before the
            ' row count, or at the first pair whose column 1 contains 共通仮設費 once spaces are
            ' removed.
            While lRowExcel < lRowExcelCount - 3

                If InStr(Replace(.Item(lRowExcel, 1).Text & .Item(lRowExcel + 1, 1).Text, " ", ""), "共通仮設費") > 0 Then
                    Exit While
                End If

                ' Array.Clear sets every slot to Nothing. The numeric slots 18, 19 and 27 to 34
                ' then start from "0" rather than Nothing.
                Array.Clear(asStream, 0, asStream.Length)
                asStream(18) = "0" '内訳項目レベル
                asStream(19) = "0" '内訳項目レベル
                asStream(27) = "0" '歩掛量
                asStream(28) = "0" '歩掛り（人）
                asStream(29) = "0" '歩掛り（機）
                asStream(30) = "0" '数量１
                asStream(31) = "0" '数量２
                asStream(32) = "0" '数量３
                asStream(33) = "0" '確定代価票番号
                asStream(34) = "0" '確定代価種別

                ' Column 0 carries a code and column 1 a level-3 name. A pair with both fills only
                ' the code, which leaves slot 24 empty, so that pair is not saved.
                If (.Item(lRowExcel, 0).Text & .Item(lRowExcel + 1, 0).Text) <> "" Then
                    asStream(21) = Trim(.Item(lRowExcel, 0).Text & " " & .Item(lRowExcel + 1, 0).Text) 'コード項目
                ElseIf (.Item(lRowExcel, 1).Text & .Item(lRowExcel + 1, 1).Text) <> "" Then
                    asStream(24) = Trim(.Item(lRowExcel, 1).Text & " " & .Item(lRowExcel + 1, 1).Text) 'レベル３
                End If

                ' A code reading 本工事費, with spaces ignored, is cleared.
                If Replace(asStream(21), " ", "") = "本工事費" Then
                    asStream(21) = "" 'コード項目
                End If

                ' A spaced form such as "直 接 工 事 費" is stored without its spaces; any other name
                ' is kept as written.
                If Replace(asStream(24), " ", "") = "直接工事費" Then
                    asStream(24) = "直接工事費"
                End If

                asStream(25) = Trim(.Item(lRowExcel, 2).Text & " " & .Item(lRowExcel + 1, 2).Text) 'レベル４
                ' Unit and quantity come only from the second row of the pair.
                asStream(26) = Trim(.Item(lRowExcel + 1, 3).Text)                                         '規格・単位
                asStream(27) = ThatsNullNum(.Item(lRowExcel + 1, 5).Text)                                 '歩掛量
                sReference = Replace(Trim(.Item(lRowExcel + 1, 12).Text), " ", "")                                    '内訳書No

                ' Like with * accepts any text between 第 and 号, e.g. "第12号内訳書参照". Spaces were
                ' removed above, so spaced forms match too.
                If sReference Like "第*号内訳書参照" Then
                    sReference = GetNumInText(sReference)

                    asStream(33) = sReference
                    asStream(34) = genumReport.eDaika1
                ElseIf sReference Like "第*号代価表参照" Then
                    ' The number takes the base-1000 encoding of the price-table sheets, e.g.
                    ' "第3-2号代価表参照" gives 3002.
                    asWork1 = Split(Mid(sReference, 2, InStr(sReference, "号") - 2), "-")

                    ' Mid starts after the leading 第 and stops before 号. Each part counts 1000
                    ' times the part to its right, and a letter part becomes Asc - 65 + 100, so
                    ' "A" is 100 and "3-A" gives 3000 + 100 = 3100.
                    lWork = 0
                    For ii = UBound(asWork1) To 0 Step -1
                        If IsNumeric(asWork1(ii)) Then
                            lWork = lWork + ThatsNullNum(asWork1(ii)) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        Else
                            lWork = lWork + (Asc(UCase(asWork1(ii))) - 65 + 100) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        End If
                    Next

                    asStream(33) = lWork
                    asStream(34) = genumReport.eDaika2
                End If

                ' Slot 35 stays empty for this report. A saved pair goes to report eUtiwake under
                ' ReportNo 1, with the lLineNo and lPageNo counted here.
                asStream(35) = ""

                ' Only pairs with a level-3 name are saved. Code-only pairs still advance
                ' lLineNo.
                If asStream(24) <> "" Then
                    '内訳書に追加
                    Call SaveDBLineData(genumReport.eUtiwake, 1, lLineNo, lPageNo, asStream)
                End If

                lLineNo = lLineNo + 1
                lRowExcel = lRowExcel + 2

                ' Pages are 32 rows. Rows 2 to 31 hold 15 two-row items, then the 4 header rows of
                ' the next page are skipped (32 to 36). lPageNo counts pages here and grows by one
                ' at each break.
                If lRowExcel Mod 32 = 0 Then
                    lPageNo = lPageNo + 1
                    lRowExcel = lRowExcel + 4
                End If
            End While

        End With
        xlsSheet = Nothing

        ' Returns the Err.Number still pending, 0 when there is none, before it is shown and
        ' cleared.
        XlsToMdbKeihi = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()
    End Function

    ''' <summary>
    ''' 内訳書の処理
    ''' </summary>
    ''' <param name="xlsBook">エクセルブックへの参照</param>
    ''' <param name="sMsg1"></param>
    ''' <param name="sMsg2"></param>
    ''' <param name="lMsgStart"></param>
    ''' <param name="lMsgEnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String _
                                        , ByVal sMsg1 As String, ByVal sMsg2 As String _
                                        , ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer

        Dim xlsSheet As C1.C1Excel.XLSheet

        Dim lRowExcel As Integer
        Dim lRowExcelCount As Integer

        Dim asStream(40) As String

        Dim ii As Integer
        Dim lPageNo As Integer
        Dim lLineNo As Integer
        Dim lReportNo As Integer

        Dim sOldNum As String
        Dim sWork2 As String
        Dim asWork1() As String
        Dim lWork As Integer

        ' Keeps the last non-empty level-3 name, so later pairs that leave column 4 blank are
        ' stored under it.
        Dim sWork3 As String = ""

        On Error Resume Next

        Call gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            lRowExcelCount = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            lRowExcel = 0
            sOldNum = ""

            'PdfStreamHeadから内訳Noを取得

            lReportNo = gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika1)
            ' Numbering continues from the largest ReportNo already stored for eDaika1, so tables
            ' from earlier sheets keep their numbers. A -1 left by XlsToMdbInitType alone becomes
            ' 0.
            If lReportNo = -1 Then
                lReportNo = 0
            End If

            'while-end whileで各ページのデータのみ巡回する

            While (lRowExcel < lRowExcelCount - 1)

                'ページが変わるときでcurrent pageの時
                If Replace(.Item(lRowExcel, 9).Text, " ", "") = "内訳書" Or Replace(.Item(lRowExcel + 1, 9).Text, " ", "") = "内訳書" Then
                    ' Moving onto the title row keeps the header offsets and the progress value
                    ' relative to it. Progress is the row's share of the sheet scaled into the
                    ' slice: row 50 of 200 in slice 25-50 gives Int(0.25 × 25) + 25 = 31.
                    If Replace(.Item(lRowExcel + 1, 9).Text, " ", "") = "内訳書" Then
                        lRowExcel = lRowExcel + 1
                    End If
                    'イベント処理
                    Call gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowExcel / lRowExcelCount * (lMsgEnd - lMsgStart)) + lMsgStart)

                    ' The title record takes level 3 from column 4 two rows below, unit and
                    ' quantity from columns 22 and 21 three rows below, and the table number from
                    ' column 2 of the title row. Slot 34 marks it as eDaika1.
                    Array.Clear(asStream, 0, asStream.Length)
                    asStream(18) = "0" '内訳項目レベル
                    asStream(19) = "0" '内訳項目レベル
                    asStream(27) = "0" '歩掛量
                    asStream(28) = "0" '歩掛り（人）
                    asStream(29) = "0" '歩掛り（機）
                    asStream(30) = "0" '数量１
                    asStream(31) = "0" '数量２
                    asStream(32) = "0" '数量３
                    asStream(33) = "0" '確定代価票番号
                    asStream(34) = genumReport.eDaika1 '確定代価種別

                    '内訳書
                    asStream(24) = .Item(lRowExcel + 2, 4).Text            'レベル3

                    asStream(26) = .Item(lRowExcel + 3, 22).Text            '規格・単位
                    asStream(27) = ThatsNullNum((.Item(lRowExcel + 3, 21).Text)) '歩掛量
                    asStream(33) = ThatsNullNum((.Item(lRowExcel, 2).Text))         '内訳No

                    If sOldNum = asStream(33) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        Call SaveDBLineData(genumReport.eDaika1, lReportNo, 0, lPageNo, asStream)
                        sOldNum = asStream(33)
                    End If

                    ' Six rows past the title reach the item area. The check below skips two more
                    ' rows when the column-heading pair sits there.
                    lRowExcel = lRowExcel + 6
                End If

                ' The heading text is matched exactly, spacing included, so a heading spaced
                ' differently is read as an item pair.
                If .Item(lRowExcel + 1, 4).Text = "種     別  ･  細     別" Then
                    lRowExcel = lRowExcel + 2
                End If

                Array.Clear(asStream, 0, asStream.Length)

                asStream(18) = "0" '内訳項目レベル
                asStream(19) = "0" '内訳項目レベル
                asStream(27) = "0" '歩掛量
                asStream(28) = "0" '歩掛り（人）
                asStream(29) = "0" '歩掛り（機）
                asStream(30) = "0" '数量１
                asStream(31) = "0" '数量２
                asStream(32) = "0" '数量３
                asStream(33) = "0" '確定代価票番号
                asStream(34) = "0" '確定代価種別

                ' Level 3 joins column 4 of both rows. Trim removes only the outer spaces, so two
                ' empty cells give an empty name.
                asStream(24) = Trim(.Item(lRowExcel, 4).Text & " " & .Item(lRowExcel + 1, 4).Text) 'レベル３
                If asStream(24) <> "" Then
                    sWork3 = asStream(24)
                End If

                ' StrConv with VbStrConv.Narrow turns full-width letters into half-width ones, so
                ' both ＨＣＷ and HCW headings match. Level 4 is then built from the values below
                ' them: 1.2, 0.5 and 3 give "H1.2 C0.5 W3".
                If Replace(StrConv(.Item(lRowExcel, 8).Text & .Item(lRowExcel, 9).Text & .Item(lRowExcel, 10).Text, VbStrConv.Narrow, 0), " ", "") = "HCW" Then
                    asStream(25) = "H" & Trim(.Item(lRowExcel + 1, 8).Text & " " & "C" & .Item(lRowExcel + 1, 9).Text & " " & "W" & .Item(lRowExcel + 1, 10).Text)
                Else
                    ' Otherwise level 4 joins column 8 of the first row with columns 8 to 10 of
                    ' the second. Blank middle cells leave runs of inner spaces, because Trim only
                    ' strips the ends.
                    asStream(25) = Trim(.Item(lRowExcel, 8).Text & " " & .Item(lRowExcel + 1, 8).Text & " " & .Item(lRowExcel + 1, 9).Text & " " & .Item(lRowExcel + 1, 10).Text)  'レベル４
                End If

                ' Unit comes from the second row of column 11 and quantity from the first row of
                ' column 13.
                asStream(26) = Trim(.Item(lRowExcel + 1, 11).Text)            '規格・単位
                asStream(27) = ThatsNullNum((.Item(lRowExcel, 13).Text))     '歩掛量
                sWork2 = Replace(.Item(lRowExcel + 1, 20).Text, " ", "")             '参考資料

                ' Text containing 内訳書 is read as a table reference through GetNumInText. Otherwise
                ' text containing 代価表 is encoded as in the 費目 reader, and with neither, slots 33
                ' and 34 stay "0".
                If InStr(sWork2, "内訳書") <> 0 Then                '内訳No
                    sWork2 = GetNumInText(sWork2)
                    asStream(33) = sWork2
                    asStream(34) = genumReport.eDaika1 '確定代価種別
                ElseIf InStr(Replace(.Item(lRowExcel + 1, 20).Text, " ", ""), "代価表") <> 0 Then
                    ' Takes the text after the first character and before 号, as in "第3-2号代価表",
                    ' which gives "3-2" and encodes to 3002.
                    sWork2 = Mid(sWork2, 2, InStr(sWork2, "号") - 2)
                    asWork1 = Split(sWork2, "-")

                    lWork = 0
                    For ii = UBound(asWork1) To 0 Step -1
                        If IsNumeric(asWork1(ii)) Then
                            lWork = lWork + ThatsNullNum(asWork1(ii)) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        Else
                            lWork = lWork + (Asc(UCase(asWork1(ii))) - 65 + 100) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        End If
                    Next

                    asStream(33) = lWork
                    asStream(34) = genumReport.eDaika2
                End If

                ' Slot 35 takes the first row of column 20, whose second row held the reference
                ' just parsed.
                asStream(35) = .Item(lRowExcel, 20).Text

                ' Blank rows are not saved, but lLineNo still advances, so saved line numbers keep
                ' their sheet position.
                If (asStream(24) & asStream(25)) <> "" Then
                    ' A pair with only level-4 text inherits the last named level 3 through
                    ' sWork3.
                    If asStream(24) = "" Then
                        asStream(24) = sWork3
                    End If
                    Call SaveDBLineData(genumReport.eDaika1, lReportNo, lLineNo, lPageNo, asStream)
                End If

                lLineNo = lLineNo + 1
                lRowExcel = lRowExcel + 2
            End While

        End With
        xlsSheet = Nothing

        ' Returns the Err.Number still pending, 0 when there is none, before it is shown and
        ' cleared.
        XlsToMdbUtiwake = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()
    End Function

    ''' <summary>
    ''' 代価表の処理
    ''' </summary>
    ''' <param name="xlsBook">エクセルブックへの参照</param>
    ''' <param name="sMsg1"></param>
    ''' <param name="sMsg2"></param>
    ''' <param name="lMsgStart"></param>
    ''' <param name="lMsgEnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String _
                                        , ByVal sMsg1 As String, ByVal sMsg2 As String _
                                        , ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer

        Dim xlsSheet As C1.C1Excel.XLSheet

        Dim lRowExcel As Integer
        Dim lRowExcelCount As Integer

        Dim asStream(40) As String

        Dim ii As Integer
        Dim lPageNo As Integer
        Dim lLineNo As Integer
        Dim lReportNo As Integer

        Dim sOldNum As String
        Dim sWork2 As String
        Dim asWork1() As String
        Dim lWork As Integer

        ' True while the reader is between tables and must scan forward to the next 代価表 title. It
        ' starts True, so rows before the first title are skipped.
        Dim bSeekTitle As Boolean
        Dim sWork3 As String = ""

        On Error Resume Next

        Call gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            lRowExcelCount = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            lRowExcel = 0
            sOldNum = ""

            'PdfStreamHeadから内訳Noを取得

            lReportNo = gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika2)
            If lReportNo = -1 Then
                lReportNo = 0
            End If

            'while-end whileで各ページのデータのみ巡回する

            bSeekTitle = True
            While (lRowExcel < lRowExcelCount - 1)
                ' A 諸雑費 row ends a price table. Once that pair is stored, the rest of the page is
                ' skipped by scanning forward to the next 代価表 title row.
                If lRowExcel > 0 AndAlso Replace(.Item(lRowExcel - 1, 4).Text, " ", "") = "諸雑費" Then
                    bSeekTitle = True
                End If
                If bSeekTitle Then
                    ' Reuses lRowExcel as the For counter. Exit For leaves it on the title row,
                    ' while a full pass leaves it at lRowExcelCount, which the next check treats
                    ' as the end of the sheet.
                    For lRowExcel = lRowExcel To lRowExcelCount - 1
                        If Replace(.Item(lRowExcel, 9).Text, " ", "") = "代価表" Then
                            Exit For
                        End If
                    Next
                    If lRowExcel >= lRowExcelCount Then
                        Exit While
                    End If
                    bSeekTitle = False
                End If


                'ページが変わるときでcurrent pageの時
                If Replace(.Item(lRowExcel, 9).Text, " ", "") = "代価表" Then
                    'イベント処理
                    Call gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowExcel / lRowExcelCount * (lMsgEnd - lMsgStart)) + lMsgStart)

                    ' The title record is built as in the 内訳書 reader, but it is marked eDaika2 and
                    ' its level 3 joins column 4 of the two rows below the title.
                    Array.Clear(asStream, 0, asStream.Length)
                    asStream(18) = "0" '内訳項目レベル
                    asStream(19) = "0" '内訳項目レベル
                    asStream(27) = "0" '歩掛量
                    asStream(28) = "0" '歩掛り（人）
                    asStream(29) = "0" '歩掛り（機）
                    asStream(30) = "0" '数量１
                    asStream(31) = "0" '数量２
                    asStream(32) = "0" '数量３
                    asStream(33) = "0" '確定代価票番号
                    asStream(34) = genumReport.eDaika2 '確定代価種別

                    '代価表
                    asStream(24) = Trim(.Item(lRowExcel + 1, 4).Text & " " & .Item(lRowExcel + 2, 4).Text)                      'レベル3
                    ' The title record carries no level-4 text.
                    asStream(25) = ""
                    asStream(26) = .Item(lRowExcel + 3, 22).Text                      '規格・単位
                    asStream(27) = ThatsNullNum((.Item(lRowExcel + 3, 21).Text))     '歩掛量

                    ' The table number in column 2 is encoded the same base-1000 way as
                    ' references: "12-B" gives 12 × 1000 + 101 = 12101, and sOldNum compares
                    ' against this encoded value.
                    sWork2 = Trim(.Item(lRowExcel, 2).Text)
                    asWork1 = Split(sWork2, "-")

                    lWork = 0
                    For ii = UBound(asWork1) To 0 Step -1
                        If IsNumeric(asWork1(ii)) Then
                            lWork = lWork + ThatsNullNum(asWork1(ii)) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        Else
                            lWork = lWork + (Asc(UCase(asWork1(ii))) - 65 + 100) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        End If
                    Next
                    asStream(33) = lWork

                    If sOldNum = asStream(33) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        Call SaveDBLineData(genumReport.eDaika2, lReportNo, 0, lPageNo, asStream)
                        sOldNum = asStream(33)
                    End If

                    ' Skips the title and its header rows to reach the first item pair; unlike the
                    ' 内訳書 reader, no column-heading pair is checked for.
                    lRowExcel = lRowExcel + 6
                End If

                Array.Clear(asStream, 0, asStream.Length)
                asStream(18) = "0" '内訳項目レベル
                asStream(19) = "0" '内訳項目レベル
                asStream(27) = "0" '歩掛量
                asStream(28) = "0" '歩掛り（人）
                asStream(29) = "0" '歩掛り（機）
                asStream(30) = "0" '数量１
                asStream(31) = "0" '数量２
                asStream(32) = "0" '数量３
                asStream(33) = "0" '確定代価票番号
                asStream(34) = "0" '確定代価種別

                ' Column 4 of the second row names a group. It is remembered so that later pairs
                ' filling only column 6 are stored as "<group> <column 6>".
                If .Item(lRowExcel + 1, 4).Text <> "" Then
                    sWork3 = .Item(lRowExcel + 1, 4).Text
                End If

                ' Level 3 is set only when column 4 or column 6 of the second row has text;
                ' otherwise it stays empty.
                If .Item(lRowExcel + 1, 4).Text <> "" _
                        Or .Item(lRowExcel + 1, 6).Text <> "" Then
                    asStream(24) = Trim(sWork3 & " " & .Item(lRowExcel + 1, 6).Text)  'レベル３
                End If
                ' Same HCW rule as the 内訳書 reader, building "H… C… W…" from the second row.
                If Replace(StrConv(.Item(lRowExcel, 8).Text & .Item(lRowExcel, 9).Text & .Item(lRowExcel, 10).Text, VbStrConv.Narrow, 0), " ", "") = "HCW" Then
                    asStream(25) = "H" & Trim(ThatsNull(.Item(lRowExcel + 1, 8).Text) & " " & "C" & .Item(lRowExcel + 1, 9).Text & " " & "W" & .Item(lRowExcel + 1, 10).Text)
                Else
                    asStream(25) = Trim(.Item(lRowExcel, 8).Text & " " & .Item(lRowExcel + 1, 8).Text & " " & .Item(lRowExcel + 1, 9).Text & " " & .Item(lRowExcel + 1, 10).Text)  'レベル４
                End If
                asStream(26) = Trim(.Item(lRowExcel + 1, 11).Text) '規格・単位
                asStream(27) = ThatsNullNum((.Item(lRowExcel, 13).Text))     '歩掛量

                ' Reference parsing matches the 内訳書 reader: 内訳書 text goes through GetNumInText as
                ' eDaika1, and 代価表 text is base-1000 encoded as eDaika2.
                sWork2 = Replace(.Item(lRowExcel + 1, 20).Text, " ", "")             '参考資料

                If InStr(sWork2, "内訳書") <> 0 Then                '内訳No
                    sWork2 = GetNumInText(sWork2)
                    asStream(33) = sWork2
                    asStream(34) = genumReport.eDaika1
                ElseIf InStr(Replace(.Item(lRowExcel + 1, 20).Text, " ", ""), "代価表") <> 0 Then
                    sWork2 = Mid(sWork2, 2, InStr(sWork2, "号") - 2)
                    asWork1 = Split(sWork2, "-")

                    lWork = 0
                    For ii = UBound(asWork1) To 0 Step -1
                        If IsNumeric(asWork1(ii)) Then
                            lWork = lWork + ThatsNullNum(asWork1(ii)) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        Else
                            lWork = lWork + (Asc(UCase(asWork1(ii))) - 65 + 100) * 1000 ^ Math.Abs(ii - UBound(asWork1))
                        End If
                    Next

                    asStream(33) = lWork
                    asStream(34) = genumReport.eDaika2      '確定代価種別
                End If

                ' Slot 35 takes the first row of column 20; its second row held the reference
                ' parsed above.
                asStream(35) = .Item(lRowExcel, 20).Text
                ' A pair is saved when it has level 3 or level 4. Level 3 may be empty here, since
                ' sWork3 is used only when column 4 or 6 is filled.
                If (asStream(24) & asStream(25)) <> "" Then
                    Call SaveDBLineData(genumReport.eDaika2, lReportNo, lLineNo, lPageNo, asStream)
                End If

                ' Every pair advances the line and row, saved or not. The 諸雑費 check at the top of
                ' the loop then reads the second row of the pair just passed.
                lLineNo = lLineNo + 1
                lRowExcel = lRowExcel + 2
            End While

        End With
        xlsSheet = Nothing

        ' Returns the Err.Number still pending, 0 when there is none, before it is shown and
        ' cleared.
        XlsToMdbDaika = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()
    End Function

    ''' <summary>
    ''' Sets the sheet counter to 0. New is its only caller here, so progress slicing starts over
    ''' only with a new instance.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mlCalcSheetCount = 0
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


End Class
