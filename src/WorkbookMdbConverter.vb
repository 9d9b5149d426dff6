''' <summary>
''' Reads the sheets of a workbook and writes their lines as rows into a work database.
''' XlsToMdbInitType first seeds PdfStreamHead with pattern rows. XlsToMdb is then called once per
''' sheet: it picks one of three readers by the sheet name or by the title in cell (3, 6). Each
''' reader walks the sheet in four-row steps, fills a 41-slot string array per line and passes it to
''' SaveDBLineData. The readers share gclsDbWork, gclsXls for progress, and the sheet counter
''' mlCalcSheetCount, which places each sheet's share of the progress bar.
''' </summary>
Public Class WorkbookMdbConverter

    ''' <summary>
    ''' Number of sheets XlsToMdb has processed so far; only the constructor sets it back to 0.
    ''' </summary>
    Private mlCalcSheetCount As Integer

    ''' <summary>
    ''' ReDim replaces whatever array the caller passed with a single slot, so earlier contents are
    ''' lost.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next

        ReDim sFileNames(0)

        sFileNames(0) = ""  '特定シート名の取り込み不可

    End Sub

    ''' <summary>
    ''' The single "*" entry is the whole result; no sheet names are listed one by one.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next

        ReDim sSheetNames(0)

        sSheetNames(0) = "*"    '全てのシートが対象

    End Sub

    ''' <summary>
    ''' The caller must size the array beforehand, with first index 0 to 1 and second index covering
    ''' the report ids used. Row 0 holds the plain title and row 1 the numbered pattern; eUtiwake
    ''' gets only a row-0 title. Under On Error Resume Next, an out-of-range write is skipped
    ''' without notice.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next

        '＋,＋号＋書類名の場合は、任意の数字が入る

        'ページ名　（未設定の場合は、標準ページを表示と解釈）
        sDocumentNames(0, genumReport.eUtiwake) = "経費計算書"
        sDocumentNames(0, genumReport.eMeisai) = "内訳書"
        sDocumentNames(1, genumReport.eMeisai) = "第,号内訳書"
        sDocumentNames(0, genumReport.eDaika1) = "単価表"
        sDocumentNames(1, genumReport.eDaika1) = "第,号単価表"

    End Sub

    ''' <summary>
    ''' Inserts one pattern row each for eMeisai, eDaika1 and eDaika2, with ReportNo, LineNo and
    ''' PageNo all -1. The readers take MAX(ReportNo) per report id and turn -1 into 0, so with only
    ''' these seed rows present the first report read gets number 1.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next

        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eMeisai)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "第,号内訳書")
        gclsDbWork.AddUpdate()

        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika1)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "第,号単価表")
        gclsDbWork.AddUpdate()

        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika2)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "共通第,号")
        gclsDbWork.AddUpdate()
    End Function

    ''' <summary>
    ''' Must be called once per sheet, in sheet order, because the progress range comes from
    ''' mlCalcSheetCount. Returns the reader's Err.Number, or 0 when the sheet matches no reader.
    ''' </summary>
    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next

        Dim sMsg1 As String
        Dim lMsgStart As Integer
        Dim lMsgEnd As Integer

        XlsToMdb = 0

        'メッセージ表示時の進行状況の算出
        lMsgStart = Int(100 / xlsBook.Sheets.Count) * mlCalcSheetCount
        If mlCalcSheetCount = xlsBook.Sheets.Count - 1 Then
            lMsgEnd = 100
        Else
            lMsgEnd = Int(100 / xlsBook.Sheets.Count) * (mlCalcSheetCount + 1)
        End If
        ' The counter advances before any reader runs, so sheets that match no reader still use up
        ' their share of the progress range.
        mlCalcSheetCount = mlCalcSheetCount + 1

        '経費計算書を読む
        If sSheetName = "本工事" Then
            sMsg1 = "経費計算書を読込中..."
            XlsToMdb = XlsToMdbKeihi(xlsBook, sMsg1, "3/4", lMsgStart, lMsgEnd)

            '内訳書を読む
        ElseIf Replace(xlsBook.Sheets(sSheetName)(3, 6).Text, " ", "") = "内訳書" Then
            sMsg1 = "内訳書を読込中..."
            XlsToMdb = XlsToMdbUtiwake(xlsBook, sSheetName, sMsg1, "3/4", lMsgStart, lMsgEnd)

            '日当を読む
        ElseIf Replace(xlsBook.Sheets(sSheetName)(3, 6).Text, " ", "") = "単価表" Then
            sMsg1 = "単価表を読込中..."
            XlsToMdb = XlsToMdbDaika(xlsBook, sSheetName, sMsg1, "3/4", lMsgStart, lMsgEnd)
        End If

        'Mdb用・ページヘッダー情報
        SetMdbStreamHeadUpperStand(genumReport.eMeisai)
        SetMdbStreamHeadUpperStand(genumReport.eDaika1)

        If Err.Number <> 0 Then Call ShowError()

        Exit Function

    End Function

    ''' <summary>
    ''' Reads the fixed sheet 本工事 into eUtiwake rows, all with report number 1. Each line spans four
    ''' sheet rows: the data sits at offset i + 3 and the row above it (i + 2) holds the night
    ''' marker and the fallback remark. Reading stops at a row whose column 1 contains 直接工事費計, or
    ''' three rows short of the sheet end.
    ''' </summary>
    Private Function XlsToMdbKeihi(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim i As Integer, lMaxRow As Integer
        Dim asData(40) As String

        XlsToMdbKeihi = 0

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("本工事")
        With xlsSheet

            lMaxRow = .Rows.Count

            Dim lLineNo As Integer, lPageNo As Integer

            lPageNo = 1
            lLineNo = 1

            i = 2
            Do While i < lMaxRow - 3
                If InStr(.Item(i + 3, 1).Text, "直接工事費計") > 0 Then
                    Exit Do
                End If

                ' Clearing the array and resetting the numeric slots to "0" on every pass keeps
                ' values from the previous line out of this one.
                Array.Clear(asData, 0, asData.Length)
                asData(18) = "0"
                asData(19) = "0"
                asData(27) = "0"    '数量
                asData(28) = "0"
                asData(29) = "0"
                asData(30) = "0"
                asData(31) = "0"
                asData(32) = "0"
                asData(33) = "0"
                asData(34) = "0"

                '品名
                If .Item(i + 3, 0).Text <> "" Then
                    If Replace(.Item(i + 3, 0).Text, " ", "") <> "本工事費" Then
                        '大分類欄名称
                        asData(22) = .Item(i + 3, 0).Text
                        asData(23) = .Item(i + 3, 0).Text
                        asData(24) = .Item(i + 3, 0).Text
                    End If
                Else
                    If .Item(i + 3, 1).Text <> "" Then
                        '中分類欄名称
                        asData(23) = .Item(i + 3, 1).Text
                        asData(24) = .Item(i + 3, 1).Text
                    Else
                        If .Item(i + 3, 2).Text <> "" Then
                            '小分類欄名称
                            asData(24) = .Item(i + 3, 2).Text
                        End If
                    End If
                End If

                '”直接工事費計だけ特殊
                If Replace(asData(23), " ", "") = "直接工事費計" Then
                    asData(23) = "直接工事費計"
                    asData(24) = "直接工事費計"
                End If

                asData(25) = Trim(.Item(i + 3, 3).Text)     '単位
                asData(26) = Trim(.Item(i + 3, 5).Text)     '規格

                asData(27) = ThatsNullNum(.Item(i + 3, 4).Text)     '数量

                Dim sTempNum As String

                ' The column-8 reference, with spaces removed, selects the link pattern stored in
                ' slot 34: 第…号内訳書 gives 5, 第…号単価表 gives 6, and 共通第…号 gives 7. The number taken
                ' from it goes into slot 33.
                sTempNum = Replace(Trim(.Item(i + 3, 8).Text), " ", "")

                If sTempNum Like "第*号内訳書" Then
                    sTempNum = GetNumInText(sTempNum)
                    asData(33) = sTempNum
                    asData(34) = 5      'genumPtn
                ElseIf sTempNum Like "第*号単価表" Then
                    ' Hyphens are removed before GetNumInText reads the 単価表 number.
                    sTempNum = Replace(sTempNum, "-", "")
                    sTempNum = GetNumInText(sTempNum)
                    asData(33) = sTempNum
                    asData(34) = 6      'genumPtn

                    ' A "(夜間)" marker in column 4 of the row above adds a night suffix to slot 25,
                    ' but only if that slot does not already mention 夜間.
                    If Trim(.Item(i + 2, 4).Text) = "(夜間)" Then
                        If InStr(asData(25), "夜間") = 0 Then
                            asData(25) = asData(25) & " (夜間)"
                        End If
                    End If
                ElseIf sTempNum Like "共通第*号" Then
                    sTempNum = Replace(sTempNum, "-", "")
                    ' Example: 共通第3号 becomes 13号 before GetNumInText, so the result starts with 1.
                    ' A night row then appends another "1" to that result, without the
                    ' already-present check used in the 単価表 branch.
                    sTempNum = Replace(sTempNum, "共通第", "1")
                    sTempNum = GetNumInText(sTempNum)

                    If Trim(.Item(i + 2, 4).Text) = "(夜間)" Then
                        asData(25) = asData(25) & " (夜間)"
                        sTempNum = sTempNum & "1"
                    End If

                    asData(33) = sTempNum
                    asData(34) = 7      'genumPtn
                    ' For common references, the full column-8 text also becomes the remark in
                    ' slot 35.
                    asData(35) = Trim(.Item(i + 3, 8).Text)
                End If

                ' Otherwise the remark comes from column 8 of the row above the data row.
                If asData(35) = "" Then
                    asData(35) = Trim(.Item(i + 2, 8).Text)     '備考１
                End If

                'おいらの場合は中項目がない場合あり
                If asData(24) <> "" Then
                    Call SaveDBLineData(genumReport.eUtiwake, 1, lLineNo, lPageNo, asData)
                End If

                ' The line number advances even when the row is not saved, so saved line numbers
                ' can have gaps.
                lLineNo = lLineNo + 1
                i = i + 4

                ' Each page holds ten lines, and a two-row page header is skipped between pages.
                ' Example: i runs 2, 6, …, 38, 42; 42 Mod 42 = 0, so the page becomes 2 and i
                ' jumps to 44. Then 48 … 84 gives page 3 and i = 86, and so on.
                If i Mod 42 = 0 Then
                    lPageNo = lPageNo + 1
                    i = i + 2
                End If
            Loop

        End With
        xlsSheet = Nothing

        XlsToMdbKeihi = Err.Number

        If Err.Number <> 0 Then Call ShowError()

        Exit Function

    End Function

    ''' <summary>
    ''' Reads detail-sheet blocks into eMeisai rows. Each block starts with a header whose column 6
    ''' reads 内訳書, and the number before 号 in its column 0 identifies the report. A new number
    ''' starts a new ReportNo. A repeated number continues the same report on a further page.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim i As Integer, lMaxRow As Integer
        Dim asData(40) As String

        XlsToMdbUtiwake = 0

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet

            lMaxRow = .Rows.Count

            Dim lLineNo As Integer, lPageNo As Integer

            lPageNo = 1
            lLineNo = 1

            i = 3
            Dim sOldNum As String
            Dim sTempNum As String
            sOldNum = ""

            '内訳書のレポートナンバーをとっておく
            Dim lReportNo As Integer
            ' New report numbers continue after the highest eMeisai ReportNo already stored. The
            ' value -1 comes from the seed row added by XlsToMdbInitType.
            lReportNo = CInt(gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eMeisai))
            If lReportNo = -1 Then
                lReportNo = 0
            End If

            Do While i < lMaxRow - 1

                ' At a 計 row, the block is finished. The For loop searches column 6 from i + 4
                ' onward for the next header. If none is found, the loop leaves i at lMaxRow and
                ' reading ends. Otherwise i stops on the header row, which is handled just below.
                If Replace(.Item(i + 3, 0).Text, " ", "") = "計" Then
                    'よくある　”　以下余白　”
                    For i = i + 4 To lMaxRow - 1
                        If Replace(.Item(i, 6).Text, " ", "") = "内訳書" Then
                            Exit For
                        End If
                    Next i
                    If i >= lMaxRow Then Exit Do
                End If

                '全角スペース対策
                If Replace(.Item(i, 6).Text, " ", "") = "内訳書" Or Replace(.Item(i + 3, 6).Text, " ", "") = "内訳書" Then

                    If Replace(.Item(i + 3, 6).Text, " ", "") = "内訳書" Then
                        i = i + 3
                    End If

                    ' Worked example: i = 50, lMaxRow = 200, start 33, end 66 gives Int(50 / 200 *
                    ' 33) = Int(8.25) = 8, plus 33, so the bar shows 41.
                    Call gclsXls.ProgressSub(sMsg1, sMsg2, Int(i / lMaxRow * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Array.Clear(asData, 0, asData.Length)

                    asData(18) = "0"
                    asData(19) = "0"
                    asData(27) = "0"    '数量
                    asData(28) = "0"
                    asData(29) = "0"
                    asData(30) = "0"
                    asData(31) = "0"
                    asData(32) = "0"
                    asData(33) = "0"
                    ' The header itself is saved as a one-unit 式 line with pattern 5.
                    asData(34) = 5      'genumPtn

                    If InStr(.Item(i, 0).Text, "号") > 0 Then
                        ' Takes the text from two characters after 号. Example: "第2号 排水工" has 号 at
                        ' position 3, so Mid starts at 5 and gives "排水工".
                        asData(24) = Trim(Mid(.Item(i, 0).Text, InStr(.Item(i, 0).Text, "号") + 2))

                    End If

                    asData(25) = Trim(.Item(i + 2, 1).Text)     '摘要

                    asData(26) = "式"                           '単位
                    asData(27) = "1"                            '数量

                    If InStr(.Item(i, 0).Text, "号") > 0 Then
                        ' Only the part before 号, such as "第2", is passed to GetNumInText.
                        asData(33) = GetNumInText(Left(.Item(i, 0).Text, InStr(.Item(i, 0).Text, "号") - 1))
                    End If

                    If sOldNum = asData(33) Then
                        '同一の内訳書№だった場合の処理
                        lPageNo = lPageNo + 1
                    Else
                        '新しい内訳書№だった場合の処理
                        lPageNo = lPageNo + 1
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        Call SaveDBLineData(genumReport.eMeisai, lReportNo, 0, lPageNo, asData)
                        sOldNum = asData(33)
                    End If

                    ' Steps past the header so the detail read below is the first line under it.
                    i = i + 4
                End If


                ' The detail row at i + 3 is read on every pass, including the pass that just
                ' handled a header.
                Array.Clear(asData, 0, asData.Length)

                asData(18) = "0"
                asData(19) = "0"
                asData(27) = "0"    '数量
                asData(28) = "0"
                asData(29) = "0"
                asData(30) = "0"
                asData(31) = "0"
                asData(32) = "0"
                asData(33) = "0"
                asData(34) = "0"

                '品名
                asData(24) = Trim(.Item(i + 3, 0).Text)
                asData(25) = Trim(.Item(i + 3, 1).Text)
                asData(26) = Trim(.Item(i + 3, 3).Text)
                asData(27) = ThatsNullNum(.Item(i + 3, 2).Text)     '数量

                ' Same link patterns as the cost sheet, but the reference is in column 6 and the
                ' night marker in column 2.
                sTempNum = Replace(.Item(i + 3, 6).Text, " ", "")

                If sTempNum Like "第*号内訳書" Then
                    sTempNum = GetNumInText(sTempNum)
                    asData(33) = sTempNum
                    asData(34) = 5      'genumPtn
                ElseIf sTempNum Like "第*号単価表" Then
                    sTempNum = Replace(sTempNum, "-", "")
                    sTempNum = GetNumInText(sTempNum)
                    asData(33) = sTempNum
                    asData(34) = 6      'genumPtn

                    If Trim(.Item(i + 2, 2).Text) = "(夜間)" Then
                        If InStr(asData(25), "夜間") = 0 Then
                            asData(25) = asData(25) & " (夜間)"
                        End If
                    End If
                ElseIf sTempNum Like "共通第*号" Then
                    sTempNum = Replace(sTempNum, "-", "")
                    sTempNum = Replace(sTempNum, "共通第", "1")
                    sTempNum = GetNumInText(sTempNum)

                    If Trim(.Item(i + 2, 2).Text) = "(夜間)" Then
                        asData(25) = asData(25) & " (夜間)"
                        sTempNum = sTempNum & "1"
                    End If

                    asData(33) = sTempNum
                    asData(34) = 7      'genumPtn
                    asData(35) = Trim(.Item(i + 3, 6).Text)
                End If

                If asData(35) = "" Then
                    asData(35) = Trim(.Item(i + 2, 6).Text)     '備考 「内訳書」という文字が入る場合もある。
                End If


                ' Rows whose name is empty or 計 are not saved, but lLineNo still advances for
                ' them.
                Select Case asData(24)
                    Case "", "計"
                    Case Else
                        '品名  までもが空白の場合は行を作らない
                        Call SaveDBLineData(genumReport.eMeisai, lReportNo, lLineNo, lPageNo, asData)
                End Select

                lLineNo = lLineNo + 1

                i = i + 4

            Loop

        End With
        xlsSheet = Nothing

        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then Call ShowError()

        Exit Function

    End Function

    ''' <summary>
    ''' Reads unit-price blocks into eDaika1 rows, using the same block and numbering scheme as the
    ''' detail reader. Differences: the header title is 単価表, a block also ends at 諸雑費, and the row
    ''' under the header supplies the unit and the quantity.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim i As Integer, lMaxRow As Integer
        Dim asData(40) As String

        XlsToMdbDaika = 0

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet

            lMaxRow = .Rows.Count

            Dim lLineNo As Integer, lPageNo As Integer

            lPageNo = 1
            lLineNo = 1

            i = 3
            Dim sOldNum As String
            Dim sTempNum As String
            sOldNum = ""

            '単価表のレポートナンバーをとっておく
            Dim lReportNo As Integer
            ' As in the detail reader, numbering continues after the stored maximum, and the seed
            ' value -1 counts as none.
            lReportNo = CInt(gclsDbWork.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika1))
            If lReportNo = -1 Then
                lReportNo = 0
            End If

            '単価表どうしの間の区切りは１行空いてあり、そこから約６行くらいが単価表当りの項目。２行目に摘要があるので先頭、の行を捜し、先頭のデータを取得する。



            Do While i < lMaxRow - 1
                ' Either a 計 or a 諸雑費 row ends the current block, and the search for the next 単価表
                ' header starts four rows later.
                If Replace(.Item(i + 3, 0).Text, " ", "") = "計" Or _
                    Replace(.Item(i + 3, 0).Text, " ", "") = "諸雑費" Then
                    'よくある　”　以下余白　”
                    For i = i + 4 To lMaxRow - 1
                        If Replace(.Item(i, 6).Text, " ", "") = "単価表" Then
                            Exit For
                        End If
                    Next i
                    If i >= lMaxRow Then Exit Do
                End If

                '全角スペース対策
                If Replace(.Item(i, 6).Text, " ", "") = "単価表" Or Replace(.Item(i + 3, 6).Text, " ", "") = "単価表" Then

                    If Replace(.Item(i + 3, 6).Text, " ", "") = "単価表" Then
                        i = i + 3
                    End If

                    Call gclsXls.ProgressSub(sMsg1, sMsg2, Int(i / lMaxRow * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Array.Clear(asData, 0, asData.Length)

                    asData(18) = "0"
                    asData(19) = "0"
                    asData(27) = "0"    '数量
                    asData(28) = "0"
                    asData(29) = "0"
                    asData(30) = "0"
                    asData(31) = "0"
                    asData(32) = "0"
                    asData(33) = "0"
                    asData(34) = 6      'genumPtn

                    '摘要に単価表の名称が入る
                    If InStr(.Item(i, 0).Text, "号") > 0 Then
                        asData(24) = Trim(Mid(.Item(i, 0).Text, InStr(.Item(i, 0).Text, "号") + 2))
                    End If

                    asData(25) = Trim(.Item(i + 2, 1).Text)     '摘要
                    ' Example: "10m 当り" becomes "10m " after Replace, and then "10m" after Trim.
                    asData(26) = Trim(Replace(.Item(i + 1, 6).Text, "当り", ""))    '単位
                    ' The quantity comes from column 5 of the row under the header.
                    asData(27) = ThatsNullNum(.Item(i + 1, 5).Text)                 '数量

                    If InStr(.Item(i, 0).Text, "号") > 0 Then
                        '備考欄には単価表第１号  などのデータが入っている場合もある
                        asData(33) = GetNumInText(Left(.Item(i, 0).Text, InStr(.Item(i, 0).Text, "号") - 1)) '備考欄No

                    End If

                    If sOldNum = asData(33) Then
                        '同一の単価№だった場合の処理
                        lPageNo = lPageNo + 1
                    Else
                        '新しい単価№だった場合の処理
                        lPageNo = lPageNo + 1
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        Call SaveDBLineData(genumReport.eDaika1, lReportNo, 0, lPageNo, asData)
                        sOldNum = asData(33)
                    End If

                    i = i + 4
                End If

                Array.Clear(asData, 0, asData.Length)

                asData(18) = "0"
                asData(19) = "0"
                asData(27) = "0"    '数量
                asData(28) = "0"
                asData(29) = "0"
                asData(30) = "0"
                asData(31) = "0"
                asData(32) = "0"
                asData(33) = "0"
                asData(34) = "0"

                '品名
                asData(24) = Trim(.Item(i + 3, 0).Text)
                asData(25) = Trim(.Item(i + 3, 1).Text)
                asData(26) = Trim(.Item(i + 3, 3).Text)
                asData(27) = ThatsNullNum(.Item(i + 3, 2).Text)     '数量

                ' Trim is applied after the space removal as well, before the pattern tests.
                sTempNum = Trim(Replace(.Item(i + 3, 6).Text, " ", ""))

                If sTempNum Like "第*号内訳書" Then
                    sTempNum = GetNumInText(sTempNum)
                    asData(33) = sTempNum
                    asData(34) = 5      'genumPtn
                ElseIf sTempNum Like "第*号単価表" Then
                    sTempNum = Replace(sTempNum, "-", "")
                    sTempNum = GetNumInText(sTempNum)
                    asData(33) = sTempNum
                    asData(34) = 6      'genumPtn

                    If Trim(.Item(i + 2, 2).Text) = "(夜間)" Then
                        If InStr(asData(25), "夜間") = 0 Then
                            asData(25) = asData(25) & " (夜間)"
                        End If
                    End If
                ElseIf sTempNum Like "共通第*号" Then
                    sTempNum = Replace(sTempNum, "-", "")
                    sTempNum = Replace(sTempNum, "共通第", "1")
                    sTempNum = GetNumInText(sTempNum)

                    If Trim(.Item(i + 2, 2).Text) = "(夜間)" Then
                        asData(25) = asData(25) & " (夜間)"
                        sTempNum = sTempNum & "1"
                    End If

                    asData(33) = sTempNum
                    asData(34) = 7      'genumPtn
                    asData(35) = Trim(.Item(i + 3, 6).Text)
                End If


                If asData(35) = "" Then
                    asData(35) = Trim(.Item(i + 2, 6).Text)     '備考 「単価表」という文字が入る場合もある。
                End If

                ' Only an empty name keeps a row from being saved here; unlike the detail reader,
                ' 計 is not checked at this point.
                If asData(24) <> "" Then
                    Call SaveDBLineData(genumReport.eDaika1, lReportNo, lLineNo, lPageNo, asData)
                End If

                lLineNo = lLineNo + 1

                i = i + 4
            Loop

        End With
        xlsSheet = Nothing

        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then Call ShowError()

        Exit Function

    End Function

    ''' <summary>
    ''' Called only from the constructor; zeroes the sheet counter.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        mlCalcSheetCount = 0    'init

    End Sub

    ''' <summary>
    ''' Each new instance starts the sheet count at 0, so a fresh instance is needed to start
    ''' progress from 0 again for another workbook.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
