''' <summary>
''' Reads the two sheets of a C1Excel workbook and writes their rows as "PdfStreamHead" records
''' through gclsDbWork. XlsToMdb picks a reader by sheet name: XlsToMdbUtiwake for "内訳表" and
''' XlsToMdbMeisai for "明細書". Each reader walks the sheet in blocks of 13 rows, skips the header
''' rows, and places a row's name in an indent column by counting its leading spaces. It also turns
''' the bookmark cell into a sub-table reference before adding the row's fields between AddNew and
''' AddUpdate. The Get… methods fill caller arrays with fixed names, and XlsToMdbInitType adds two
''' setup records numbered -1. Errors are absorbed by On Error Resume Next, passed to ShowError, and
''' returned as Err.Number.
''' </summary>
Public Class XlsToMdbConverter

    ' Column positions of this layout's row array (the indent columns are eName-4 to eName).
    Private Enum genumCol
        ''' <summary>
        ''' The record loops run over every integer from eMusi to eTemp3, 18 to 39. Positions
        ''' without a member, such as 19 and 28 to 32, are written too, under the name gsColName
        ''' gives them.
        ''' </summary>
        eMusi = 18
        ''' <summary>
        ''' eName is the deepest indent level, and eName-4 to eName-1 (20 to 23) hold the shallower
        ''' levels. Each row fills at most one of these five columns.
        ''' </summary>
        eName = 24
        eStand = 25
        eUnit = 26
        eQuant1 = 27
        eNo = 33
        eUserCodeType = 34
        eMisc = 35
        eTemp3 = 39
    End Enum

#Region "モジュール作成情報"
    '	プロジェクト: 2005
    ' 機能    　: 複数のシート間で入力データを連動する機能
    ' 対象         : 汎用
    '　　　　　   : H20号単価表 - シートと明細書読込
    '
    ' ---------------------------------------------
    '  SYSTEM        : ＣＡＬＳユーティリティ
    '  FILE NAME     : cVinit045.xls_clsXlsToMdb
    '  Outline       : Default Setting
    '--------------------------------------------------------------------
#End Region

    ''' <summary>
    ''' Gives the caller a one-element array that holds an empty string.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)

        On Error Resume Next

        ReDim sFileNames(0)

        sFileNames(0) = ""

    End Sub

    ''' <summary>
    ''' These two strings are the only sheet names XlsToMdb acts on. The array order sets which
    ''' sheet a caller that loops over it reads first.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)

        On Error Resume Next

        ReDim sSheetNames(1)

        sSheetNames(0) = "内訳表"
        sSheetNames(1) = "明細書"

    End Sub

    ''' <summary>
    ''' The array is not resized here, so the caller must size it to cover both rows and the report
    ''' indices. Under On Error Resume Next, an index out of range skips that assignment without any
    ''' sign. Row 1 holds the same heading text that XlsToMdbInitType stores in hName.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        On Error Resume Next

        sDocumentNames(0, genumReport.eUtiwake) = "内訳表"
        sDocumentNames(0, genumReport.eMeisai) = "明細書"
        sDocumentNames(1, genumReport.eMeisai) = "明細 第,号表"
        sDocumentNames(0, genumReport.eDaika1) = "代価表"
        sDocumentNames(1, genumReport.eDaika1) = "施工 第,号表"

    End Sub

    ''' <summary>
    ''' ReportNo, LineNo and PageNo of -1 never clash with the numbers the readers assign, which
    ''' start at 0 or 1. No return value is set, so the function returns 0.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next
        gclsDbWork.AddNew("PdfStreamHead")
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

    '=========================================================================
    ' 機能      : 複数のシート間で入力データを連動するPDFページのデータを更新する。
    '
    ' 返り値    : 0      - 成功
    '           : 0以外  - 失敗
    '
    ' 機能説明  : 複数のシート間で入力データを連動するPDFページのデータを更新する。
    '-------------------------------------------------------------------------
    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, _
                            ByRef sSheetName As String) As Integer

        ' Any other sheet name leaves lResult at 0, so it reports success without reading
        ' anything.
        On Error Resume Next

        Dim lResult As Integer

        If sSheetName = "内訳表" Then
            ' Each sheet gets its own progress band, 10 to 50 or 50 to 90. XlsToMdbMeisai scales
            ' its updates inside the band, and XlsToMdbUtiwake reports only the band's start.
            gclsXls.ProgressSub("内訳表を読込中...", "3/4", 10)
            lResult = XlsToMdbUtiwake(xlsBook, "内訳表を読込中...", "3/4", 10, 50)
        ElseIf sSheetName = "明細書" Then
            gclsXls.ProgressSub("明細書を読込中...", "3/4", 50)
            lResult = XlsToMdbMeisai(xlsBook, "明細書を読込中...", "3/4", 50, 90)
        End If

        ' The readers have already shown and cleared their own errors, so this catches only errors
        ' raised in this method.
        If Err.Number <> 0 Then Call ShowError()
        ' エラーオブジェクトのクリア
        If Err.Number <> 0 Then Err.Clear()

        XlsToMdb = lResult

    End Function

    '=========================================================================
    ' 機能      : 複数のシート間で入力データを連動するPDFページのデータを更新する。
    '
    ' 返り値    : 0      - 成功
    '           : 0以外  - 失敗
    '
    ' 機能説明  : 複数のシート間で入力データを連動するPDFページのデータを更新する。
    '-------------------------------------------------------------------------
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, _
                                     ByVal sMsg1 As String, _
                                     ByVal sMsg2 As String, _
                                     ByVal lMsgStart As Integer, _
                                     ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        Dim xlsSheet As C1.C1Excel.XLSheet

        Dim i As Integer
        Dim lRow As Integer
        Dim lRowsCnt As Integer
        Dim eCol As genumCol
        Dim lPage As Integer
        Dim lLine As Integer
        Dim sData() As String
        Dim lLevel As Integer
        Dim sLeft() As String

        Dim sTmp As String

        ReDim sData(40)

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        ' The sheet is found by name, independent of the sSheetName argument.
        xlsSheet = xlsBook.Sheets("内訳表")

        With xlsSheet

            lRowsCnt = .Rows.Count
            lPage = 1
            lLine = 1

            ' Reading starts at row 3, past the first block's header rows. It stops at the total
            ' row or one row short of the last row, whichever comes first.
            lRow = 3
            While lRow < lRowsCnt - 1

                ' The total row ends the table and is not written.
                If InStr(.Item(lRow, 0).Text, "直接工事費計") > 0 Then Exit While

                ' sData is rebuilt for each row so no value carries over from the previous row.
                ' Count-like positions start as "0" and the text positions start as Nothing.
                ReDim sData(40)
                sData(18) = "0"
                sData(19) = "0"
                sData(genumCol.eQuant1) = "0"
                sData(28) = "0"
                sData(29) = "0"
                sData(30) = "0"
                sData(31) = "0"
                sData(32) = "0"
                sData(genumCol.eNo) = "0"
                sData(genumCol.eUserCodeType) = "0"

                'ソースコード
                sLeft = Split(.Item(lRow, 0).Text, vbLf)
                ' Padding to three elements lets a cell with fewer than two line feeds be read.
                ' Trim$ turns the added Nothing elements into empty strings.
                ReDim Preserve sLeft(2)

                ' The second and third lines of column 0 hold the work class text. The first line
                ' keeps its leading spaces for the indent test below.
                sLeft(1) = Trim$(sLeft(1))
                sLeft(2) = Trim$(sLeft(2))

                ' The count of leading half-width spaces sets the indent column: 9 spaces go to
                ' eName, 7 to eName-1, and so on down to 1 space for eName-4. The longest prefix
                ' is tested first because a longer run also matches every shorter test. Text with
                ' no leading space is placed in no column.
                If Left(sLeft(0), 9) = Space(9) Then
                    sData(genumCol.eName - 0) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 7) = Space(7) Then
                    sData(genumCol.eName - 1) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 5) = Space(5) Then
                    sData(genumCol.eName - 2) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 3) = Space(3) Then
                    sData(genumCol.eName - 3) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 1) = Space(1) Then
                    sData(genumCol.eName - 4) = Trim$(sLeft(0))
                End If

                '工事区分
                'sDataに全角スペースがはいるので元に戻す。2005/04/05
                If Len(sLeft(1)) + Len(sLeft(2)) > 0 Then
                    ' The two lines are joined with CRLF so that later code can either flatten
                    ' them into one line or append them to a heading.
                    sData(genumCol.eStand) = sLeft(1) & vbCrLf & sLeft(2)
                Else
                    sData(genumCol.eStand) = ""
                End If

                'コードNo.（一部欠落あり）
                sData(genumCol.eUnit) = .Item(lRow, 2).Text
                '単価
                sData(genumCol.eQuant1) = ThatsNullNum(.Item(lRow, 1).Text)

                'BookMark
                sLeft = Split(.Item(lRow, 5).Text, vbLf)
                ' Column 5 gets the same three-line padding. Its third line becomes the remark
                ' column.
                ReDim Preserve sLeft(2)

                ' The second line of the bookmark cell names a sub-table. A detail-table reference
                ' gives user code type 5 and a construction-table reference type 6, with the table
                ' number kept in eNo.
                If sLeft(1) Like "明細　第*号表" Then
                    sTmp = GetNumInText(sLeft(1))
                    sData(genumCol.eNo) = sTmp
                    sData(genumCol.eUserCodeType) = 5
                ElseIf sLeft(1) Like "施工　第*号表" Then
                    ' Hyphens are removed only for the construction reference. For "1-2", for
                    ' example, GetNumInText receives "12".
                    sTmp = Replace(sLeft(1), "-", "")
                    sTmp = GetNumInText(sTmp)
                    sData(genumCol.eNo) = sTmp
                    sData(genumCol.eUserCodeType) = 6
                End If

                '摘要
                sData(genumCol.eMisc) = sLeft(2)

                ' The type is stored as text, "0", "5" or "6", and compared here as a number.
                Select Case sData(genumCol.eUserCodeType)

                Case 5, 6

                    ' A row that references a sub-table always prints at level 4. Its name is
                    ' moved from the first filled indent column into eName.
                    If Len(sData(genumCol.eName)) = 0 Then
                        ' Scanning from eName-4 upward finds the single filled indent column, if
                        ' there is one. Because at most one column is filled, at most one move
                        ' happens.
                        For i = 0 To 3
                            If Len(sData(genumCol.eName - 4 + i)) > 0 Then
                                sData(genumCol.eName) = sData(genumCol.eName - 4 + i)
                                sData(genumCol.eName - 4 + i) = ""
                                Exit For
                            End If
                        Next

                    End If

                    lLevel = 4

                Case Else
                    ' A row with a code in column 2 is a priced item at level 4. If its name is
                    ' already in eName, the work class lines are flattened to one line. Otherwise
                    ' the name moves into eName and the CRLF stays.
                    If Len(sData(genumCol.eUnit)) > 0 Then
                        If Len(sData(genumCol.eName)) > 0 Then
                            sData(genumCol.eStand) = Replace(sData(genumCol.eStand), vbCrLf, " ")
                        Else
                            For i = 0 To 3
                                If Len(sData(genumCol.eName - 4 + i)) > 0 Then
                                    sData(genumCol.eName) = sData(genumCol.eName - 4 + i)
                                    sData(genumCol.eName - 4 + i) = ""
                                    Exit For
                                End If
                            Next
                        End If
                        lLevel = 4
                    Else
                        ' A row with no code is a heading. The work class text is appended to the
                        ' name in its indent column, and lLevel becomes that column's depth, from
                        ' 0 for eName-4 to 3 for eName-1. lLevel is not reset per row. A heading
                        ' at eName, or one with no work class, keeps the previous row's level.
                        If Len(sData(genumCol.eStand)) > 0 Then
                            For i = 0 To 3
                                If Len(sData(genumCol.eName - 4 + i)) > 0 Then
                                    sData(genumCol.eName - 4 + i) = sData(genumCol.eName - 4 + i) + " " + sData(genumCol.eStand)
                                    sData(genumCol.eStand) = ""
                                    lLevel = i
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End Select

                ' lLevel starts at 0 and is only ever set to 4 or to a loop index from 0 to 3. So
                ' this test passes for every row that reaches it, and lLevel itself is not stored.
                If lLevel >= 0 And lLevel <= 4 Then

                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eUtiwake)

                    ' The whole "内訳表" sheet is stored as report 1, and lLine numbers its rows
                    ' across all pages.
                    gclsDbWork.AddData("ReportNo", 1)
                    gclsDbWork.AddData("LineNo", lLine)
                    gclsDbWork.AddData("PageNo", lPage)
                    ' 各列のデータを編集
                    For eCol = genumCol.eMusi To genumCol.eTemp3
                        ' The eName value is stored as built here, without the extra trim or
                        ' double-space collapse applied to the other columns.
                        If eCol <> genumCol.eName Then
                            ' Every other column is trimmed and its double spaces are collapsed
                            ' before it is stored.
                            gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim$(sData(eCol))))
                        Else
                            gclsDbWork.AddData(gsColName(eCol), sData(eCol))
                        End If
                    Next
                    gclsDbWork.AddUpdate()

                End If

                '現在行を１つインクリメント
                lLine = lLine + 1
                lRow = lRow + 1

                ' The sheet repeats a 13-row block whose first three rows are headers. When lRow
                ' reaches a multiple of 13 it skips them, so row 12 is followed by row 16. Each
                ' block therefore gives rows 13k+3 to 13k+12, ten data rows.
                If lRow Mod 13 = 0 Then
                    'ページを１つインクリメント
                    lPage = lPage + 1
                    '行を３つ進める
                    lRow = lRow + 3
                End If

            End While

        End With
        xlsSheet = Nothing

        ' Err.Number is read before ShowError and Clear, so the caller gets the error left in Err,
        ' or 0 if there was none.
        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then Call ShowError()
        ' エラーオブジェクトのクリア
        If Err.Number <> 0 Then Err.Clear()

        Exit Function

    End Function

    '=========================================================================
    ' 機能      : 複数のシート間で入力データを連動するPDFページのデータを更新する。
    '
    ' 返り値    : 0      - 成功
    '           : 0以外  - 失敗
    '
    ' 機能説明  : 複数のシート間で入力データを連動するPDFページのデータを更新する。
    '-------------------------------------------------------------------------
    Private Function XlsToMdbMeisai(ByRef xlsBook As C1.C1Excel.C1XLBook, _
                                    ByVal sMsg1 As String, _
                                    ByVal sMsg2 As String, _
                                    ByVal lMsgStart As Integer, _
                                    ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        Dim xlsSheet As C1.C1Excel.XLSheet

        Dim lRow As Integer
        Dim lRowsCnt As Integer
        Dim eCol As genumCol
        Dim lPage As Integer
        Dim lLine As Integer

        Dim sData() As String
        Dim lLevel As Integer
        Dim sLeft() As String

        Dim sTmp As String

        Dim lReportNo As Integer
        Dim sItemNo As String

        Dim i As Integer

        ReDim sData(40)
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
        xlsSheet = xlsBook.Sheets("明細書")
        With xlsSheet

            lRowsCnt = .Rows.Count
            lPage = 1
            lLine = 1
            ' Reading starts at row 0 because the first row of a block is the item header, which
            ' is handled in the Mod 13 branch.
            lRow = 0
            sItemNo = ""
            lReportNo = 0

            While lRow < lRowsCnt - 1

                If InStr(.Item(lRow, 0).Text, "　　　　　　　　　　　　計") > 0 Then
                    ' A total row ends the current item, so reading jumps to the first row of the
                    ' next 13-row page. For example, a total on row 20 or 25 gives Int(lRow/13)*13 +
                    ' 13 = 26.
                    lRow = Int(lRow / 13) * 13 + 13
                    ' If the jump moves past the sheet's rows, reading ends there without the
                    ' header branch.
                    If lRow >= lRowsCnt Then Exit While
                End If

                ' 項目No
                If lRow Mod 13 = 0 Then
                    ' The position is scaled into the band. For example, row 130 of 260 with a
                    ' band of 50 to 90 gives Int(0.5*40)+50 = 70.
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowsCnt * (lMsgEnd - lMsgStart)) + lMsgStart)

                    ' On a header row every column is reset, and the type is set to 5 so the
                    ' header record reads as a detail-table entry.
                    ReDim sData(40)
                    sData(18) = "0"
                    sData(19) = "0"
                    sData(genumCol.eQuant1) = "0"
                    sData(28) = "0"
                    sData(29) = "0"
                    sData(30) = "0"
                    sData(31) = "0"
                    sData(32) = "0"
                    sData(genumCol.eNo) = "0"
                    sData(genumCol.eUserCodeType) = 5

                    '項目名
                    sLeft = Split(DeleteDoubleSpace(Trim$(.Item(lRow, 2).Text)), " ")
                    ' The header text is split on single spaces. All words except the last two
                    ' form the name, the second to last is the quantity, and the last, without 当り,
                    ' is the unit. For "A B 10 m当り" this gives "A B", 10 and "m". The text needs
                    ' at least two words.
                    sTmp = ""
                    For i = 0 To UBound(sLeft) - 2
                        sTmp = sTmp & " " & sLeft(i)
                    Next
                    ' Mid$ from position 2 drops the leading space the loop adds before the first
                    ' word.
                    sData(genumCol.eName) = Mid$(sTmp, 2)
                    sData(genumCol.eUnit) = Replace(sLeft(UBound(sLeft)), "当り", "")
                    sData(genumCol.eQuant1) = ThatsNullNum(sLeft(UBound(sLeft) - 1))

                    'BookMark
                    sLeft = Split(Trim$(.Item(lRow, 0).Text), vbLf)
                    sTmp = ""
                    If sLeft(0) Like "明細　第*号" Then
                        sTmp = GetNumInText(sLeft(0))
                    End If

                    If IsNumeric(sTmp) Then
                        sData(genumCol.eNo) = sTmp
                    End If

                    ' A header with the same number as the previous item is a continuation, so
                    ' only the page advances. A new number starts a new report: ReportNo goes up,
                    ' lLine restarts at 1, and the header itself is written as LineNo 0. The first
                    ' header always counts as new because sItemNo starts empty.
                    If sItemNo = sData(genumCol.eNo) Then
                        lPage = lPage + 1
                    Else
                        lPage = lPage + 1
                        lReportNo = lReportNo + 1
                        lLine = 1

                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", genumReport.eMeisai)

                        gclsDbWork.AddData("ReportNo", lReportNo)
                        gclsDbWork.AddData("LineNo", 0)
                        gclsDbWork.AddData("PageNo", lPage)
                        ' 各列のデータを編集
                        For eCol = genumCol.eMusi To genumCol.eTemp3
                            If eCol <> genumCol.eName Then
                                gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim$(sData(eCol))))
                            Else
                                gclsDbWork.AddData(gsColName(eCol), sData(eCol))
                            End If
                        Next
                        gclsDbWork.AddUpdate()

                        sItemNo = sData(genumCol.eNo)
                    End If

                    ' Skips the three header rows, so this same pass goes on to read the block's
                    ' first detail row, 13k+3.
                    lRow = lRow + 3

                End If

                ' Detail rows use the same cell layout, indent placement, bookmark decoding and
                ' level rules as the "内訳表" reader.
                ReDim sData(40)
                sData(18) = "0"
                sData(19) = "0"
                sData(genumCol.eQuant1) = "0"
                sData(28) = "0"
                sData(29) = "0"
                sData(30) = "0"
                sData(31) = "0"
                sData(32) = "0"
                sData(genumCol.eNo) = "0"    ' これがないとエラー発生
                sData(genumCol.eUserCodeType) = "0"

                'ソースコード
                sLeft = Split(.Item(lRow, 0).Text, vbLf)
                ReDim Preserve sLeft(2)

                sLeft(1) = Trim$(sLeft(1))
                sLeft(2) = Trim$(sLeft(2))

                If Left(sLeft(0), 9) = Space(9) Then
                    sData(genumCol.eName - 0) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 7) = Space(7) Then
                    sData(genumCol.eName - 1) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 5) = Space(5) Then
                    sData(genumCol.eName - 2) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 3) = Space(3) Then
                    sData(genumCol.eName - 3) = Trim$(sLeft(0))
                ElseIf Left(sLeft(0), 1) = Space(1) Then
                    sData(genumCol.eName - 4) = Trim$(sLeft(0))
                End If

                '工事区分
                'sDataに全角スペースがはいるので元に戻す。2005/04/05
                If Len(sLeft(1)) + Len(sLeft(2)) > 0 Then
                    sData(genumCol.eStand) = sLeft(1) & vbCrLf & sLeft(2)
                Else
                    sData(genumCol.eStand) = ""
                End If

                'コードNo.（一部欠落あり）
                sData(genumCol.eUnit) = .Item(lRow, 2).Text

                '単価
                sData(genumCol.eQuant1) = ThatsNullNum(.Item(lRow, 1).Text)

                'BookMark
                sLeft = Split(.Item(lRow, 5).Text, vbLf)
                ReDim Preserve sLeft(2)

                If sLeft(1) Like "明細　第*号表" Then
                    sTmp = GetNumInText(sLeft(1))
                    sData(genumCol.eNo) = sTmp
                    sData(genumCol.eUserCodeType) = 5
                ElseIf sLeft(1) Like "施工　第*号表" Then
                    sTmp = Replace(sLeft(1), "-", "")
                    sTmp = GetNumInText(sTmp)
                    sData(genumCol.eNo) = sTmp
                    sData(genumCol.eUserCodeType) = 6
                End If

                '摘要
                sData(genumCol.eMisc) = sLeft(2)

                Select Case sData(genumCol.eUserCodeType)

                Case 5, 6

                    If Len(sData(genumCol.eName)) = 0 Then
                        For i = 0 To 3
                            If Len(sData(genumCol.eName - 4 + i)) > 0 Then
                                sData(genumCol.eName) = sData(genumCol.eName - 4 + i)
                                sData(genumCol.eName - 4 + i) = ""
                                Exit For
                            End If
                        Next

                    End If
                    lLevel = 4

                Case Else
                    If Len(sData(genumCol.eUnit)) > 0 Then
                        If Len(sData(genumCol.eName)) > 0 Then
                            sData(genumCol.eStand) = Replace(sData(genumCol.eStand), vbCrLf, " ")
                        Else
                            For i = 0 To 3
                                If Len(sData(genumCol.eName - 4 + i)) > 0 Then
                                    sData(genumCol.eName) = sData(genumCol.eName - 4 + i)
                                    sData(genumCol.eName - 4 + i) = ""
                                    Exit For
                                End If
                            Next
                        End If
                        lLevel = 4
                    Else
                        If Len(sData(genumCol.eStand)) > 0 Then
                            For i = 0 To 3
                                If Len(sData(genumCol.eName - 4 + i)) > 0 Then
                                    sData(genumCol.eName - 4 + i) = sData(genumCol.eName - 4 + i) + " " + sData(genumCol.eStand)
                                    sData(genumCol.eStand) = ""
                                    lLevel = i
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End Select

                If lLevel >= 0 And lLevel <= 4 Then

                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eMeisai)

                    ' Detail rows take the current item's ReportNo and PageNo. Their LineNo
                    ' continues from 1 after the item's header record.
                    gclsDbWork.AddData("ReportNo", lReportNo)
                    gclsDbWork.AddData("LineNo", lLine)
                    gclsDbWork.AddData("PageNo", lPage)

                    ' 各列のデータを編集
                    For eCol = genumCol.eMusi To genumCol.eTemp3
                        If eCol <> genumCol.eName Then
                            gclsDbWork.AddData(gsColName(eCol), DeleteDoubleSpace(Trim$(sData(eCol))))
                        Else
                            gclsDbWork.AddData(gsColName(eCol), sData(eCol))
                        End If
                    Next

                    gclsDbWork.AddUpdate()
                End If

                '現在行を１つインクリメント
                lLine = lLine + 1
                lRow = lRow + 1

                ' After row 12 comes row 16, so this path skips row 13 and the header branch
                ' above. The header branch runs only at row 0 and at the block start reached after
                ' a total row, so a block with no total row continues the current item.
                If lRow Mod 13 = 0 Then
                    'ページを１つインクリメント
                    lPage = lPage + 1
                    '行を３つ進める
                    lRow = lRow + 3
                    ' The progress bar updates once per block, at the same scaled position as in
                    ' the header branch.
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowsCnt * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If

            End While

        End With
        xlsSheet = Nothing

        ' As in the other reader, the caller gets the last error left in Err, or 0 if there was
        ' none.
        XlsToMdbMeisai = Err.Number

        If Err.Number <> 0 Then Call ShowError()
        ' エラーオブジェクトのクリア
        If Err.Number <> 0 Then Err.Clear()

        Exit Function

    End Function

End Class
