' Converts three worksheets of a C1Excel workbook (内訳表, 明細書 and 単価表) into PdfStreamHead records,
' building each one with gclsDbWork's AddNew, AddData and AddUpdate calls. XlsToMdb picks a reader
' by sheet name and gives it a slice of the progress bar. Each reader walks its sheet in 13-row
' pages and splits multi-line cells on LF into code, name and spec lines. It fills a 41-slot
' column buffer and writes a record for each accepted row, plus a LineNo 0 record at the start of
' each numbered statement. XlsToMdbInitType writes two default records, and the name helpers
' supply the sheet and document names that the readers match on.
Option Strict Off
Option Explicit On

Imports C1.C1Excel

''' <summary>
''' The class has no fields of its own. Every method works through shared objects such as
''' gclsDbWork, gclsXls and gsColName, so what the readers write depends on how those are set up
''' before XlsToMdb runs.
''' </summary>
Public Class XlsWorkbookImporter

#Region "    GetFileNames"
    '
    ' 機能　：Inputフォルダにコピーする雛形ファイル名が入っているジャーナルファイル
    '           (XXXXXXXX.MDB)の名前を返すサブルーチン
    '
    ' 戻り　：雛形ファイルが入っているジャーナルファイルのファイル名
    '
    ' 履歴　：2005/06/05
    '
    Public Sub GetFileNames(ByRef sFileNames() As String)

        ' Any error from the ReDim or the assignment is swallowed, so the caller gets no error
        ' signal from this routine.
        On Error Resume Next
        ' ReDim without Preserve replaces whatever array the caller passed with a one-element
        ' array, and its single element is set to a blank string on the next line.
        ReDim sFileNames(0)
        sFileNames(0) = ""

    End Sub
#End Region

#Region "    GetSheetNames"
    '
    ' 機能　：シート(変換対象となるMDBファイルのテーブル)名を返すサブルーチン
    '
    ' 戻り　：シート(テーブル)名
    '
    ' 履歴　：2005/06/05
    '
    Public Sub GetSheetNames(ByRef sSheetNames() As String)

        On Error Resume Next
        ' ReDim (2) makes three elements, indexes 0 to 2. These strings must match the names that
        ' XlsToMdb compares against exactly, or XlsToMdb reads nothing from that sheet.
        ReDim sSheetNames(2)
        sSheetNames(0) = "内訳表"
        sSheetNames(1) = "明細書"
        sSheetNames(2) = "単価表"

    End Sub
#End Region

#Region "    GetDocumentNames"
    '
    ' 機能　：ドキュメント名を返すサブルーチン
    '
    ' 戻り　：ドキュメント名
    '
    ' 履歴　：2005/06/05
    '
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        ' The caller's array is not resized here, so its first dimension needs at least two slots
        ' and its second must cover the genumReport values used. Otherwise the failed assignments
        ' are skipped silently under On Error Resume Next. Row 1 is set only for 明細書 and 単価表, and
        ' it holds the same text that XlsToMdbInitType stores as hName.
        On Error Resume Next
        sDocumentNames(0, genumReport.eUtiwake) = "内訳表"
        sDocumentNames(0, genumReport.eMeisai) = "明細書"
        sDocumentNames(1, genumReport.eMeisai) = "明細 第,号表"
        sDocumentNames(0, genumReport.eDaika1) = "単価表"
        sDocumentNames(1, genumReport.eDaika1) = "施工 第,号表"


    End Sub
#End Region

#Region "    XlsToMdbInitType"
    '
    ' 機能　：1レコード目のみ特殊なXlsToMdbで必要な前処理を行うサブルーチン
    '
    ' 戻り　：0
    '
    ' 履歴　：2005/06/05
    '
    Public Function XlsToMdbInitType() As Integer

        ' The function result is never assigned, so it returns 0 on every path.
        On Error Resume Next

        'システムデフォルト値'
        gclsDbWork.AddNew("PdfStreamHead")
        ' ReportNo, LineNo and PageNo of -1 lie outside the values the readers write: ReportNo
        ' starts at 1, LineNo at 0 for statement headers and 1 for rows, and PageNo at 1. These
        ' two default rows therefore cannot collide with any imported row.
        gclsDbWork.AddData("ReportId", genumReport.eMeisai)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "明細 第,号表")
        gclsDbWork.AddUpdate()

        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika1)
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "施工 第,号表")
        gclsDbWork.AddUpdate()


    End Function
#End Region

#Region "    XlsToMdb"
    '
    ' 機能　：TECCSをエクセルからMDBの指定テーブルに変換するサブルーチン
    '
    ' 戻り　：エラーコード(0:正常終了 0以外:エラー)
    '
    ' 履歴　：2005/06/05
    '
    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer

        ' The three readers get adjacent progress ranges: 10 to 30, 30 to 60 and 60 to 90, all
        ' under the same 3/4 step label. Any other sheet name matches none of the branches, writes
        ' nothing and returns 0.
        On Error Resume Next

        If sSheetName = "内訳表" Then
            XlsToMdb = XlsToMdbUtiwake(xlsBook, "内訳表を読込中...", "3/4", 10, 30)
        ElseIf sSheetName = "明細書" Then
            XlsToMdb = XlsToMdbMeisai(xlsBook, "明細書を読込中...", "3/4", 30, 60)
        ElseIf sSheetName = "単価表" Then
            XlsToMdb = XlsToMdbTanka(xlsBook, "単価表を読込中...", "3/4", 60, 90)
        End If

        ' Each reader reports and clears its own errors and passes the number back as its result.
        ' This check therefore sees only errors raised by the dispatch itself.
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Function
#End Region


#Region "		XlsToMdbUtiwake"

    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, _
                                     ByVal sMsg1 As String, _
                                     ByVal sMsg2 As String, _
                                     ByVal lMsgStart As Integer, _
                                     ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        ' プログレスメーター表示
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
        Dim xlsSheet As XLSheet = xlsBook.Sheets.Item("内訳表")

        Dim lRowIdx As Integer
        Dim lRowCnt As Integer
        Dim lPageNo As Integer
        Dim lLineNo As Integer
        ' Declaring the array with bound 40 gives 41 slots, 0 to 40, indexed by genumCol
        ' positions. Each record writes the slots from genumCol.eMusi to 39.
        Dim sColData(40) As String
        Dim eCol As genumCol
        Dim lItemIdx As Integer
        Dim sText As String
        Dim sItemInText As String
        Dim sTextInLine() As String
        Dim lLevel As Integer
        Dim lItemMax As Integer

        Dim bData As Boolean
        Dim bResumeData As Boolean
        Dim bBodyTop As Boolean

        With xlsSheet
            ' This first pass measures the deepest indentation found among rows with a blank unit
            ' column. The row-level tests below work relative to that width instead of fixed space
            ' counts.
            lRowCnt = .Rows.Count

            ' コード桁数を求める
            lItemMax = 0
            For lRowIdx = 0 To lRowCnt - 1
                If Len(Trim(.Item(lRowIdx, 2).Text)) = 0 Then
                    sText = .Item(lRowIdx, 0).Text
                    ' Counting down from 11, a line with 5 leading spaces passes the test for
                    ' widths 5 down to 1, so it raises lItemMax to 5. Indents wider than 11 count
                    ' as 11.
                    For lItemIdx = 11 To 1 Step -1
                        If Left(sText, lItemIdx) = Space(lItemIdx) Then
                            If lItemMax < lItemIdx Then lItemMax = lItemIdx
                        End If
                    Next
                End If
            Next
            ' With a floor of 7, the narrowest test below, lItemMax - 6, always checks at least
            ' one leading space.
            If lItemMax < 7 Then lItemMax = 7

            lPageNo = 1
            lLineNo = 1

            ' 1.工種、種別、細別のレベル、名称を取り出し、対応するカラムへセット
            lRowIdx = 3
            ' Starting at row 3 skips the first page's three heading rows, matching the +3 skip at
            ' each later page break. bData controls whether rows are written, and bBodyTop marks
            ' the next written record as the start of a body.
            bData = True
            bBodyTop = True

            While lRowIdx < lRowCnt
                ' 工事費計の文字が出ていれば以降の行は表示しない
                If InStr(.Item(lRowIdx, 0).Text, "   直接工事費計") > 0 Then
                    bData = False
                ElseIf InStr(.Item(lRowIdx, 0).Text, "   工事費計") > 0 Then
                    bResumeData = True
                    bBodyTop = True
                End If

                If bData Then
                    ' The buffer is reset for every row. The numeric slots 18, 19 and 27 to 34
                    ' start as "0", and every other slot is Nothing after Array.Clear.
                    Call Array.Clear(sColData, 0, sColData.Length)
                    sColData(18) = "0"
                    sColData(19) = "0"
                    sColData(27) = "0"
                    sColData(28) = "0"
                    sColData(29) = "0"
                    sColData(30) = "0"
                    sColData(31) = "0"
                    sColData(32) = "0"
                    sColData(33) = "0"
                    sColData(34) = "0"

                    sTextInLine = Split(.Item(lRowIdx, 0).Text, vbLf)
                    ' Padding to three elements means a one- or two-line cell still has indexes 1
                    ' and 2. Those padded entries are Nothing, which Trim and Len treat as empty.
                    ' Any lines past the third are dropped.
                    ReDim Preserve sTextInLine(2)

                    ' Indentation picks one code slot in steps of two spaces, tested from widest
                    ' to narrowest because a wide indent also passes every narrower test. Example
                    ' with lItemMax 9: 11 or more spaces go to slot 24, 9 or 10 to 23, 7 or 8 to
                    ' 22, 5 or 6 to 21, 3 or 4 to 20, and fewer than 3 fill no slot.
                    If (Left(sTextInLine(0), lItemMax + 2) = Space(lItemMax + 2)) Then
                        ' セル内第3行(工事区分)
                        sColData(24) = Trim(sTextInLine(0))
                    ElseIf (Left(sTextInLine(0), lItemMax) = Space(lItemMax)) Then
                        ' セル内第2行(工種)
                        sColData(23) = Trim(sTextInLine(0))
                    ElseIf (Left(sTextInLine(0), lItemMax - 2) = Space(lItemMax - 2)) Then
                        ' セル内第1行(種別)
                        sColData(22) = Trim(sTextInLine(0))
                    ElseIf (Left(sTextInLine(0), lItemMax - 4) = Space(lItemMax - 4)) Then
                        ' セル内第0行(細別)
                        sColData(21) = Trim(sTextInLine(0))
                    ElseIf (Left(sTextInLine(0), lItemMax - 6) = Space(lItemMax - 6)) Then
                        sColData(20) = Trim(sTextInLine(0))
                    End If

                    ' 品目名称と規格をセット
                    sTextInLine(1) = Trim(sTextInLine(1))
                    sTextInLine(2) = Trim(sTextInLine(2))
                    ' Name and spec are joined with CRLF only when at least one is non-empty. A
                    ' row with neither gets an empty slot 25 rather than a lone line break.
                    If Len(sTextInLine(1)) + Len(sTextInLine(2)) > 0 Then
                        sColData(25) = sTextInLine(1) & vbCrLf & sTextInLine(2)
                    Else
                        sColData(25) = ""
                    End If

                    ' 単位、数量
                    sColData(26) = .Item(lRowIdx, 2).Text
                    sColData(27) = ThatsNullNum(.Item(lRowIdx, 1).Text)

                    ' 単価構成
                    sTextInLine = Split(.Item(lRowIdx, 5).Text, vbLf)
                    ReDim Preserve sTextInLine(2)

                    If sTextInLine(1) Like "明細　第*号表" Then
                        sItemInText = GetNumInText(sTextInLine(1))
                        sColData(33) = sItemInText
                        sColData(34) = "5"
                    ElseIf sTextInLine(1) Like "施工　第*号表" Then
                        sItemInText = Replace(sTextInLine(1), "-", "")
                        sItemInText = GetNumInText(sItemInText)
                        sColData(33) = sItemInText
                        sColData(34) = "6"
                    End If
                    sColData(35) = sTextInLine(2)

                    ' テキストレベルをセット
                    Select Case sColData(34)
                        Case "5", "6" ' 明細書式、施工
                            If Len(sColData(24)) = 0 Then
                                For lItemIdx = 0 To 3
                                    If Len(sColData(20 + lItemIdx)) > 0 Then
                                        sColData(24) = sColData(20 + lItemIdx)
                                        sColData(20 + lItemIdx) = ""
                                        Exit For
                                    End If
                                Next
                            End If
                            lLevel = 4 ' Lv0
                        Case Else
                            ' When slot 24 already holds text, name and spec are flattened onto
                            ' one line by replacing the CRLF with a space.
                            If Len(sColData(26)) > 0 Then ' 工種ありランクは本工種のみ
                                If Len(sColData(24)) > 0 Then ' 工事区分あり
                                    sColData(25) = Replace(sColData(25), vbCrLf, " ")
                                Else ' 工事区分なし
                                    ' コード最上段の内容を工事区分へセット
                                    For lItemIdx = 0 To 3
                                        If Len(sColData(20 + lItemIdx)) > 0 Then
                                            sColData(24) = sColData(20 + lItemIdx)
                                            sColData(20 + lItemIdx) = ""
                                            Exit For
                                        End If
                                    Next
                                End If
                                lLevel = 4 ' Lv0
                            Else
                                If Len(sColData(25)) > 0 Then ' 品名・規格あり
                                    For lItemIdx = 0 To 3
                                        If Len(sColData(20 + lItemIdx)) > 0 Then
                                            sColData(20 + lItemIdx) = sColData(20 + lItemIdx) & " " & Replace(sColData(25), vbCrLf, " ")
                                            sColData(25) = ""
                                            lLevel = lItemIdx
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                    End Select


                    ' 摘要がないものは、出力しない
                    If lLevel >= 0 And lLevel <= 4 Then

                        ' A record is written only when at least one of slots 20 to 24 has text.
                        ' If all are empty the loop ends with lItemIdx 5, which fails the check
                        ' below.
                        For lItemIdx = 0 To 4
                            If Len(sColData(20 + lItemIdx)) > 0 Then Exit For
                        Next

                        If lItemIdx <= 4 Then

                            gclsDbWork.AddNew("PdfStreamHead")
                            gclsDbWork.AddData("ReportId", genumReport.eUtiwake)
                            ' Every 内訳表 record uses ReportNo 1. Page and line come from the
                            ' running counters, not from a statement number.
                            gclsDbWork.AddData("ReportNo", 1)
                            gclsDbWork.AddData("LineNo", lLineNo)
                            gclsDbWork.AddData("PageNo", lPageNo)
                            ' The unit column is stored exactly as read. Every other column is
                            ' trimmed and passed through DeleteDoubleSpace first.
                            For eCol = genumCol.eMusi To 39
                                If eCol = genumCol.eUnit Then
                                    gclsDbWork.AddData(gsColName(eCol), sColData(eCol))
                                Else
                                    gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sColData(eCol))))
                                End If
                            Next
                            ' BodyDelimiter goes on the first record written at the start and on
                            ' the first written after each construction-cost total. bBodyTop
                            ' clears only when a record is actually written, so skipped rows do
                            ' not use up the mark.
                            If bBodyTop Then
                                gclsDbWork.AddData("BodyDelimiter", glBODYDELIMITER_HEADTOP)
                                bBodyTop = False
                            End If
                            gclsDbWork.AddUpdate()

                        End If
                    End If
                End If

                ' LineNo advances for every row visited, including rows that are not written, and
                ' it is never reset at page breaks. Written records can therefore have gaps in
                ' their LineNo values.
                lLineNo = lLineNo + 1
                lRowIdx = lRowIdx + 1
                ' The sheet is laid out in 13-row pages. Example: after row 12, lRowIdx becomes 13,
                ' so the next page's heading rows 13 to 15 are never read, reading resumes at 16 and
                ' the page number goes up. LineNo does not count the skipped rows.
                If lRowIdx Mod 13 = 0 Then
                    ' Progress is scaled into the caller's range. With lRowIdx 16 of 160 rows and
                    ' a range of 10 to 30, Int(16 / 160 * 20) + 10 = 12.
                    lPageNo = lPageNo + 1
                    lRowIdx = lRowIdx + 3
                    ' プログレスメーター表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowIdx / lRowCnt * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If

                If bResumeData Then
                    bData = True
                    bResumeData = False
                End If
            End While


        End With

        ' The result is read from Err before ShowError and Clear run, so the caller sees the most
        ' recent trapped error number, or 0.
        xlsSheet = Nothing

        XlsToMdbUtiwake = Err.Number
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Function


#End Region

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
#Region "		XlsToMdbMeisai"

    ''' <summary>
    ''' Reads the 明細書 sheet as 13-row pages. A page's top row is a statement header: column 2 holds
    ''' name, quantity and unit separated by spaces, and column 0 holds the 明細 number. Body rows are
    ''' parsed like 内訳表 rows, but with fixed indentation widths.
    ''' </summary>
    Private Function XlsToMdbMeisai(ByRef xlsBook As C1XLBook, _
                                    ByVal sMsg1 As String, _
                                    ByVal sMsg2 As String, _
                                    ByVal lMsgStart As Integer, _
                                    ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        ' プログレスメーター表示
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
        Dim xlsSheet As XLSheet = xlsBook.Sheets.Item("明細書")

        Dim lRowIdx As Integer
        Dim lRowCnt As Integer
        Dim lPageNo As Integer
        Dim lLineNo As Integer
        Dim sColData(40) As String
        Dim eCol As genumCol
        Dim lItemIdx As Integer
        Dim lReportNo As Integer
        Dim sOldNum As String
        Dim sItemInText As String
        Dim sTextInLine() As String
        Dim sWork As String
        Dim lLevel As Integer

        With xlsSheet
            lRowCnt = .Rows.Count

            lPageNo = 1
            lLineNo = 1

            ' 1.工種、種別、細別のレベル、名称を取り出し、対応するカラムへセット
            lRowIdx = 0
            ' sOldNum holds the previous header's statement number. A header that repeats it
            ' continues the same statement instead of starting a new one. Because it starts empty,
            ' the first header always begins statement 1.
            sOldNum = ""
            lReportNo = 0
            While lRowIdx < lRowCnt

                ' A total row in column 0 ends the statement, and reading jumps to the top row of
                ' the next page. Example: a total at row 10 or 12 gives Int(10 / 13) * 13 + 13 = 13.
                If InStr(xlsSheet.Item(lRowIdx, 0).Text, "　　　　　　　　　　　　計") > 0 Then
                    lRowIdx = Int(lRowIdx / 13) * 13 + 13
                    If lRowIdx >= lRowCnt Then
                        Exit While
                    End If
                End If

                ' This is true when lRowIdx is a multiple of 13, the top row of a page; for
                ' example, 26 + 1 = 27 and 27 Mod 13 = 1. A page reached through the page break at
                ' the loop's end starts at its row 3, so only row 0 and pages entered through a
                ' total row pass through here.
                If (lRowIdx + 1) Mod 13 = 1 Then

                    ' プログレスメーター表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowIdx / lRowCnt * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Call Array.Clear(sColData, 0, sColData.Length)
                    sColData(18) = "0"
                    sColData(19) = "0"
                    sColData(27) = "0"
                    sColData(28) = "0"
                    sColData(29) = "0"
                    sColData(30) = "0"
                    sColData(31) = "0"
                    sColData(32) = "0"
                    sColData(33) = "0"
                    ' Header records are stored with kind 5, whereas body rows start with kind 0
                    ' and take 5 or 6 only from a column 5 reference.
                    sColData(34) = "5" ' 明細書式

                    ' 必須項目が入っていないものは出力しないで次へ
                    If Len(Trim(xlsSheet.Item(lRowIdx, 2).Text)) = 0 Then Exit While

                    ' 名称, 数量, 単位をセット
                    ' 空白1文字を単一の空白にする
                    sWork = DeleteDoubleSpace(Trim(xlsSheet.Item(lRowIdx, 2).Text))
                    ' The header text is split on single spaces. The last word is the unit, with
                    ' 当り removed; the word before it is the quantity; all earlier words are
                    ' rejoined as the name. Example: "基礎 工 1 m3当り" gives name "基礎 工", quantity "1"
                    ' and unit "m3".
                    sTextInLine = Split(sWork, " ")
                    sWork = ""
                    For lItemIdx = 0 To UBound(sTextInLine) - 2
                        sWork = sWork & " " & sTextInLine(lItemIdx)
                    Next
                    ' Mid from position 2 drops the leading space that the join loop adds before
                    ' the first word.
                    sColData(24) = Mid(sWork, 2)
                    sColData(26) = Replace(sTextInLine(UBound(sTextInLine)), "当り", "")
                    sColData(27) = ThatsNullNum(sTextInLine(UBound(sTextInLine) - 1))

                    ' 明細書番号, 行番号を取得
                    sTextInLine = Split(Trim(xlsSheet.Item(lRowIdx, 0).Text), vbLf)
                    sWork = ""
                    If sTextInLine(0) Like "明細　第*号" Then
                        sWork = GetNumInText(sTextInLine(0))
                    End If
                    ' Only a numeric result replaces slot 33's default "0". Consecutive headers
                    ' whose numbers are missing or non-numeric therefore compare equal and share
                    ' one statement.
                    If IsNumeric(sWork) Then sColData(33) = sWork

                    ' 同一明細書の行であれば行番号を採番してテーブルへ追加
                    ' 違うなら行番号をリセット、明細書番号を採番してテーブルへ追加
                    If sOldNum = sColData(33) Then
                        ' PageNo advances at every header. A new statement number also bumps
                        ' ReportNo, restarts LineNo at 1 and writes a LineNo 0 record carrying the
                        ' header's name, quantity, unit and number. Example: headers numbered 3, 3
                        ' and 4 give ReportNo 1, 1 and 2, with two header records in all.
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lReportNo = lReportNo + 1
                        lLineNo = 1
                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", genumReport.eMeisai)
                        gclsDbWork.AddData("ReportNo", lReportNo)
                        gclsDbWork.AddData("LineNo", 0)
                        gclsDbWork.AddData("PageNo", lPageNo)
                        For eCol = genumCol.eMusi To 39
                            If eCol = genumCol.eUnit Then
                                gclsDbWork.AddData(gsColName(eCol), sColData(eCol))
                            Else
                                gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sColData(eCol))))
                            End If
                        Next
                        gclsDbWork.AddUpdate()

                        sOldNum = sColData(33)

                    End If
                    ' The three rows below the header are skipped, and the same iteration goes on
                    ' to parse row 3 of the page as a body row.
                    lRowIdx = lRowIdx + 3
                End If

                ' The buffer is cleared again, so header values such as the name in slot 24 do not
                ' carry over into body rows.
                Call Array.Clear(sColData, 0, sColData.Length)
                sColData(18) = "0"
                sColData(19) = "0"
                sColData(27) = "0"
                sColData(28) = "0"
                sColData(29) = "0"
                sColData(30) = "0"
                sColData(31) = "0"
                sColData(32) = "0"
                sColData(33) = "0"
                sColData(34) = "0"

                '-------------------------
                '2.コード欄第n行と直上の罫線から、名称を決定、セットする

                ' 各行はvbLfで区切られているので、行ごとに配列の要素へ分解
                sTextInLine = Split(xlsSheet.Item(lRowIdx, 0).Text, vbLf)
                ' Fixed widths replace the measured width used for 内訳表: 9 or more spaces go to
                ' slot 24, 7 or 8 to 23, 5 or 6 to 22, 3 or 4 to 21, and 1 or 2 to 20.
                ReDim Preserve sTextInLine(2)

                ' 各行のスペース先頭個数をカウント、
                ' 各行のデータの前後の空白を削除
                If Left(sTextInLine(0), 9) = Space(9) Then
                    ' セル内第3行(工事区分)
                    sColData(24) = Trim(sTextInLine(0))
                ElseIf (Left(sTextInLine(0), 7) = Space(7)) Then
                    ' セル内第2行(工種)
                    sColData(23) = Trim(sTextInLine(0))
                ElseIf (Left(sTextInLine(0), 5) = Space(5)) Then
                    ' セル内第1行(種別)
                    sColData(22) = Trim(sTextInLine(0))
                ElseIf (Left(sTextInLine(0), 3) = Space(3)) Then
                    ' セル内第0行(細別)
                    sColData(21) = Trim(sTextInLine(0))

                ElseIf (Left(sTextInLine(0), 1) = Space(1)) Then
                    ' セル内第0行(細別)
                    sColData(20) = Trim(sTextInLine(0))
                End If

                ' 品目名称と規格をセット
                sTextInLine(1) = Trim(sTextInLine(1))
                sTextInLine(2) = Trim(sTextInLine(2))
                If Len(sTextInLine(1)) + Len(sTextInLine(2)) > 0 Then
                    ' As in 内訳表, name and spec are joined with CRLF only when one of them has
                    ' text.
                    sColData(25) = sTextInLine(1) & vbCrLf & sTextInLine(2)
                Else
                    sColData(25) = ""
                End If

                ' 単位、数量
                sColData(26) = xlsSheet.Item(lRowIdx, 2).Text
                sColData(27) = ThatsNullNum(xlsSheet.Item(lRowIdx, 1).Text)

                ' 単価構成
                sTextInLine = Split(xlsSheet.Item(lRowIdx, 5).Text, vbLf)
                ReDim Preserve sTextInLine(2)

                ' The reference parsing and the level rules that follow are the same as for 内訳表
                ' rows.
                If sTextInLine(1) Like "明細　第*号表" Then
                    sItemInText = GetNumInText(sTextInLine(1))
                    sColData(33) = sItemInText
                    sColData(34) = "5"
                ElseIf sTextInLine(1) Like "施工　第*号表" Then
                    sItemInText = Replace(sTextInLine(1), "-", "")
                    sItemInText = GetNumInText(sItemInText)
                    sColData(33) = sItemInText
                    sColData(34) = "6"
                End If
                sColData(35) = sTextInLine(2)

                ' テキストレベルをセット
                Select Case sColData(34)
                    Case "5", "6" ' 明細書式、施工
                        If Len(sColData(24)) = 0 Then
                            For lItemIdx = 0 To 3
                                If Len(sColData(20 + lItemIdx)) > 0 Then
                                    sColData(24) = sColData(20 + lItemIdx)
                                    sColData(20 + lItemIdx) = ""
                                    Exit For
                                End If
                            Next
                        End If
                        lLevel = 4 ' Lv0
                    Case Else
                        If Len(sColData(26)) > 0 Then ' 工種ありランクは本工種のみ
                            If Len(sColData(24)) > 0 Then ' 工事区分あり
                                sColData(25) = Replace(sColData(25), vbCrLf, " ")
                            Else ' 工事区分なし
                                ' コード最上段の内容を工事区分へセット
                                For lItemIdx = 0 To 3
                                    If Len(sColData(20 + lItemIdx)) > 0 Then
                                        sColData(24) = sColData(20 + lItemIdx)
                                        sColData(20 + lItemIdx) = ""
                                        Exit For
                                    End If
                                Next
                            End If
                            lLevel = 4 ' Lv0
                        Else
                            If Len(sColData(25)) > 0 Then ' 品名・規格あり
                                For lItemIdx = 0 To 3
                                    If Len(sColData(20 + lItemIdx)) > 0 Then
                                        sColData(20 + lItemIdx) = sColData(20 + lItemIdx) & " " & Replace(sColData(25), vbCrLf, " ")
                                        sColData(25) = ""
                                        lLevel = lItemIdx
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                End Select

                ' 摘要がないものは、出力しない
                If lLevel >= 0 And lLevel <= 4 Then

                    ' Unlike 内訳表, there is no check that a code slot has text, so body rows with
                    ' empty code lines are written too. They carry the current statement's
                    ' ReportNo.
                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eMeisai)
                    gclsDbWork.AddData("ReportNo", lReportNo)
                    gclsDbWork.AddData("LineNo", lLineNo)
                    gclsDbWork.AddData("PageNo", lPageNo)
                    For eCol = genumCol.eMusi To 39
                        If eCol = genumCol.eUnit Then
                            gclsDbWork.AddData(gsColName(eCol), sColData(eCol))
                        Else
                            gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sColData(eCol))))
                        End If
                    Next
                    gclsDbWork.AddUpdate()

                End If

                lLineNo = lLineNo + 1
                lRowIdx = lRowIdx + 1
                ' Page stepping matches 内訳表: after row 12 of a page, reading resumes at row 3 of
                ' the next page and PageNo goes up, on top of the increment each header adds.
                If lRowIdx Mod 13 = 0 Then
                    lPageNo = lPageNo + 1
                    lRowIdx = lRowIdx + 3
                    ' プログレスメーター表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowIdx / lRowCnt * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If
            End While

        End With

        xlsSheet = Nothing

        ' The result is the last trapped error number, captured before ShowError and Clear run.
        XlsToMdbMeisai = Err.Number
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Function


#End Region


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
#Region "		XlsToMdbTanka"

    Private Function XlsToMdbTanka(ByRef xlsBook As C1XLBook, _
                                   ByVal sMsg1 As String, _
                                   ByVal sMsg2 As String, _
                                   ByVal lMsgStart As Integer, _
                                   ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        ' プログレスメーター表示
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
        Dim xlsSheet As XLSheet = xlsBook.Sheets.Item("単価表")

        Dim lRowIdx As Integer
        Dim lRowCnt As Integer
        Dim lPageNo As Integer
        Dim lLineNo As Integer
        Dim sColData(40) As String
        Dim eCol As genumCol
        Dim lItemIdx As Integer
        Dim lReportNo As Integer
        Dim sOldNum As String
        Dim sItemInText As String
        Dim sTextInLine() As String
        Dim sWork As String
        Dim lLevel As Integer

        With xlsSheet
            lRowCnt = .Rows.Count

            lPageNo = 1
            lLineNo = 1

            ' 1.工種、種別、細別のレベル、名称を取り出し、対応するカラムへセット
            lRowIdx = 0
            sOldNum = ""
            lReportNo = 0
            While lRowIdx < lRowCnt

                ' The total labels begin with two half-width spaces followed by full-width spaces.
                ' A row containing either 合計 or 単位当り ends the statement.
                If InStr(xlsSheet.Item(lRowIdx, 0).Text, "  　　　　　　　　　　　合計") > 0 Or _
                    InStr(xlsSheet.Item(lRowIdx, 0).Text, "  　　　　　　　　　　　単位当り") > 0 Then

                    ' The jump lands on the top row of the next page. Example: a total at row 20
                    ' gives Int(20 / 13) * 13 + 13 = 26.
                    lRowIdx = Int(lRowIdx / 13) * 13 + 13

                    Dim lRowMergeIdx As Integer
                    ' Looks at row 3 of the target page, its first body row. If column 0 there is
                    ' inside a merged range, or the row is itself a total, the target moves one
                    ' page further. Example: lRowIdx 26 becomes Int(27 / 13) * 13 + 14 - 1 = 39.
                    ' This repeats until a page's row 3 is neither.
                    Do
                        For lRowMergeIdx = 0 To xlsSheet.MergedCells.Count - 1
                            ' The For loop keeps going after lRowIdx changes, so merged ranges
                            ' later in the list are tested against the new page's row 3.
                            If xlsSheet.MergedCells(lRowMergeIdx).Contains(New C1.C1Excel.XLCellRange(lRowIdx + 3, lRowIdx + 3, 0, 0)) Then
                                lRowIdx = Int((lRowIdx + 1) / 13) * 13 + 14 - 1
                            End If
                        Next
                        If InStr(xlsSheet.Item(lRowIdx + 3, 0).Text, "  　　　　　　　　　　　合計") > 0 Or _
                                InStr(xlsSheet.Item(lRowIdx + 3, 0).Text, "  　　　　　　　　　　　単位当り") > 0 Then
                            lRowIdx = Int((lRowIdx + 1) / 13) * 13 + 14 - 1
                        Else
                            Exit Do
                        End If
                    Loop

                    ' The page skips can run past the last row, in which case reading stops.
                    If lRowIdx >= lRowCnt Then
                        Exit While
                    End If
                End If

                If (lRowIdx + 1) Mod 13 = 1 Then

                    ' プログレスメーター表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowIdx / lRowCnt * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Call Array.Clear(sColData, 0, sColData.Length)
                    sColData(18) = "0"
                    sColData(19) = "0"
                    sColData(27) = "0"
                    sColData(28) = "0"
                    sColData(29) = "0"
                    sColData(30) = "0"
                    sColData(31) = "0"
                    sColData(32) = "0"
                    sColData(33) = "0"
                    ' Header records are stored with kind 6. Slot 24 takes column 2 as the
                    ' statement name.
                    sColData(34) = "6"

                    sColData(24) = Trim(xlsSheet.Item(lRowIdx, 2).Text)

                    ' 摘要
                    ' The description keeps its line breaks, which are turned from LF into the
                    ' CRLF used between name and spec elsewhere.
                    sColData(25) = Replace(TrimMultiline(xlsSheet.Item(lRowIdx, 4).Text), vbLf, vbCrLf)

                    ' Column 6 is normalised to single spaces and padded to three words. "1 m3当り"
                    ' gives quantity "1" and unit "m3" once 当り is removed.
                    sTextInLine = Split(DeleteDoubleSpace(Trim(xlsSheet.Item(lRowIdx, 6).Text)), " ")

                    ReDim Preserve sTextInLine(2)

                    sColData(26) = Replace(sTextInLine(1), "当り", "")
                    sColData(27) = ThatsNullNum(sTextInLine(0))

                    ' 施工番号, 行番号を取得
                    sTextInLine = Split(Trim(xlsSheet.Item(lRowIdx, 0).Text), vbLf)
                    sWork = ""
                    If sTextInLine(0) Like "施工　第*号" Then
                        ' Hyphens are removed before GetNumInText, as for 施工 references. Only a
                        ' numeric result replaces the default "0" in slot 33.
                        sWork = GetNumInText(Replace(sTextInLine(0), "-", ""))
                    End If
                    If IsNumeric(sWork) Then sColData(33) = sWork

                    ' 同一明細書の行であれば行番号を採番してテーブルへ追加
                    ' 違うなら行番号をリセット、明細書番号を採番してテーブルへ追加
                    If sOldNum = sColData(33) Then
                        ' The header is handled as in 明細書: a new 施工 number starts a new ReportNo
                        ' and writes a LineNo 0 record, while a repeated number only advances
                        ' PageNo.
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lReportNo = lReportNo + 1
                        lLineNo = 1

                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", genumReport.eDaika1)
                        gclsDbWork.AddData("ReportNo", lReportNo)
                        gclsDbWork.AddData("LineNo", 0)
                        gclsDbWork.AddData("PageNo", lPageNo)
                        For eCol = genumCol.eMusi To 39
                            If eCol = genumCol.eUnit Then
                                gclsDbWork.AddData(gsColName(eCol), sColData(eCol))
                            Else
                                gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sColData(eCol))))
                            End If
                        Next
                        gclsDbWork.AddUpdate()

                        sOldNum = sColData(33)

                    End If


                    ' As in 明細書, the header's three rows are skipped and row 3 of the page is
                    ' parsed in the same iteration.
                    lRowIdx = lRowIdx + 3
                End If
                Call Array.Clear(sColData, 0, sColData.Length)
                sColData(18) = "0"
                sColData(19) = "0"
                sColData(27) = "0"
                sColData(28) = "0"
                sColData(29) = "0"
                sColData(30) = "0"
                sColData(31) = "0"
                sColData(32) = "0"
                sColData(33) = "0"
                sColData(34) = "0"

                '-------------------------
                '2.コード欄第n行と直上の罫線から、名称を決定、セットする

                ' 各行はvbLfで区切られているので、行ごとに配列の要素へ分解
                sTextInLine = Split(xlsSheet.Item(lRowIdx, 0).Text, vbLf)
                ReDim Preserve sTextInLine(3)

                sColData(24) = Trim(sTextInLine(1))

                ' 品目名称と規格をセット
                sTextInLine(2) = Trim(sTextInLine(2))
                sTextInLine(3) = Trim(sTextInLine(3))
                If Len(sTextInLine(2)) + Len(sTextInLine(3)) > 0 Then
                    sColData(25) = sTextInLine(2) & vbCrLf & sTextInLine(3)
                Else
                    sColData(25) = ""
                End If

                ' 単位、数量
                sColData(26) = xlsSheet.Item(lRowIdx, 2).Text
                ' Column 2 is the unit and column 1 the quantity, the same columns the other
                ' readers use for body rows.
                sColData(27) = ThatsNullNum(xlsSheet.Item(lRowIdx, 1).Text)

                ' 単価構成
                sTextInLine = Split(xlsSheet.Item(lRowIdx, 5).Text, vbLf)
                ReDim Preserve sTextInLine(2)

                ' The column 5 reference parsing is the same as in the other two readers.
                If sTextInLine(1) Like "明細　第*号表" Then
                    sItemInText = GetNumInText(sTextInLine(1))
                    sColData(33) = sItemInText
                    sColData(34) = "5"
                ElseIf sTextInLine(1) Like "施工　第*号表" Then
                    sItemInText = Replace(sTextInLine(1), "-", "")
                    sItemInText = GetNumInText(sItemInText)
                    sColData(33) = sItemInText
                    sColData(34) = "6"
                End If
                sColData(35) = sTextInLine(2)

                ' テキストレベルをセット
                Select Case sColData(34)

                    Case "5", "6" ' 明細書式、施工

                        If Len(sColData(24)) = 0 Then
                            For lItemIdx = 0 To 3
                                If Len(sColData(20 + lItemIdx)) > 0 Then
                                    sColData(24) = sColData(20 + lItemIdx)
                                    sColData(20 + lItemIdx) = ""
                                    Exit For
                                End If
                            Next
                        End If
                        lLevel = 4 ' Lv0

                    Case Else
                        If Len(sColData(26)) > 0 Then ' 工種ありランクは本工種のみ

                            If Len(sColData(24)) > 0 Then ' 工事区分あり
                                ' With slot 24 filled, a row that has a unit gets its name and
                                ' spec flattened onto one line.
                                sColData(25) = Replace(sColData(25), vbCrLf, " ")
                            Else ' 工事区分なし
                                ' コード最上段の内容を工事区分へセット
                                For lItemIdx = 0 To 3
                                    If Len(sColData(20 + lItemIdx)) > 0 Then
                                        sColData(24) = sColData(20 + lItemIdx)
                                        sColData(20 + lItemIdx) = ""
                                        Exit For
                                    End If
                                Next
                            End If
                            lLevel = 4 ' Lv0

                        Else
                            If Len(sColData(25)) > 0 Then ' 品名・規格あり
                                For lItemIdx = 0 To 3
                                    If Len(sColData(20 + lItemIdx)) > 0 Then
                                        sColData(20 + lItemIdx) = sColData(20 + lItemIdx) & " " & Replace(sColData(25), vbCrLf, " ")
                                        sColData(25) = ""
                                        lLevel = lItemIdx
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                End Select

                ' 摘要がないものは、出力しない
                If lLevel >= 0 And lLevel <= 4 Then
                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eDaika1)
                    gclsDbWork.AddData("ReportNo", lReportNo)
                    gclsDbWork.AddData("LineNo", lLineNo)
                    gclsDbWork.AddData("PageNo", lPageNo)
                    For eCol = genumCol.eMusi To 39
                        If eCol = genumCol.eUnit Then
                            gclsDbWork.AddData(gsColName(eCol), sColData(eCol))
                        Else
                            gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim(sColData(eCol))))
                        End If
                    Next
                    gclsDbWork.AddUpdate()
                End If

                lLineNo = lLineNo + 1
                lRowIdx = lRowIdx + 1
                ' The page step matches the other readers, but progress here is updated only at
                ' header rows.
                If lRowIdx Mod 13 = 0 Then
                    lPageNo = lPageNo + 1
                    lRowIdx = lRowIdx + 3
                End If


            End While

        End With

        xlsSheet = Nothing

        ' The result is the last trapped error number, read before ShowError and Clear run.
        XlsToMdbTanka = Err.Number
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Function


#End Region

End Class
