' Imports the sheet named 金抜設計書 from a C1Excel workbook into PdfStreamHead records through
' gclsDbWork, each record built as AddNew, a run of AddData calls, then AddUpdate. XlsToMdb passes
' the workbook to XlsToMdb2, which walks the sheet in 43-row pages from row 86. It sends each page
' to one of three readers, chosen by the text in column 2 two rows below the page start: a 第…号内訳書
' statement, a 第…号代価表 price table, or otherwise the works list that ends at a ＊直接工事費＊ row. Each
' reader fills a 41-slot string array indexed by genumCol and writes slots 18 to 39 under the
' names in gsColName. The line number, the statement and table counters, the last heading read and
' the empty-total flag are owned by XlsToMdb2 and passed by reference, so these values carry
' across pages.
Option Strict Off
Option Explicit On

Imports C1.C1Excel
Public Class XlsReportImporter2

    ' Column positions of this layout's row array (the name goes to eNameKou + level).
    Private Enum genumCol
        ''' <summary>
        ''' Slots from eMusi up to 39 are the ones written to the database; lower slots are never
        ''' written.
        ''' </summary>
        eMusi = 18
        eNameKou = 20
        eNumber = 23
        eName = 24
        eRemark = 25
        eUnit = 26
        eQuant1 = 27
        ''' <summary>
        ''' eUtiwakeNo and eDaikaNo share slot 33, so a statement number and a table number land in
        ''' the same field; every branch below sets at most one of them for a given record.
        ''' </summary>
        eUtiwakeNo = 33
        eDaikaNo = 33
        ''' <summary>
        ''' Holds 5 for a statement reference, 6 for a price-table reference, and "0" when a row
        ''' references neither.
        ''' </summary>
        ePdfDataType = 34
        eKoujiKousyu = 35
    End Enum

    ''' <summary>
    ''' Always hands back a one-element array holding an empty string, replacing whatever array the
    ''' caller passed in.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)

        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    ''' <summary>
    ''' Returns the single sheet name that XlsToMdb acts on.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)

        On Error Resume Next
        ReDim sSheetNames(0)
        sSheetNames(0) = "金抜設計書"
    End Sub

    ''' <summary>
    ''' Writes into an array the caller has already sized. Row 0 gets document titles and row 1 gets
    ''' the 第,号 patterns, which are given only for statements and price tables. Under On Error
    ''' Resume Next, an assignment outside the caller's bounds is skipped without notice.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next

        sDocumentNames(0, genumReport.eUtiwake) = "本工事費内訳書"
        sDocumentNames(0, genumReport.eMeisai) = "内訳書"
        sDocumentNames(1, genumReport.eMeisai) = "第,号内訳書"
        sDocumentNames(0, genumReport.eDaika1) = "代価表"
        sDocumentNames(1, genumReport.eDaika1) = "第,号代価表"
    End Sub


    ''' <summary>
    ''' Adds the two pattern records, with ReportNo, LineNo and PageNo all -1. The page readers
    ''' never produce -1: their page numbers start at 1, and their report and line numbers start at
    ''' 0 or 1. The result is never assigned, so the function returns 0.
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
        gclsDbWork.AddData("hName", "第,号代価表")
        gclsDbWork.AddUpdate()
    End Function

    ''' <summary>
    ''' Any sheet name other than 金抜設計書 returns 0 without reading the workbook. The progress bar
    ''' runs from 10 to 90 under phase label 3/4.
    ''' </summary>
    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer

        On Error Resume Next

        Dim iErrNo As Integer

        ' 金抜設計書 
        If sSheetName = "金抜設計書" Then
            iErrNo = XlsToMdb2(xlsBook, "金抜設計書を読込中...", "3/4", 10, 90)
        End If

        ' XlsToMdb2 returns a Long; Option Strict Off lets it narrow to Integer here.
        XlsToMdb = iErrNo
        If Err.Number <> 0 Then
            ShowError()
        End If

        'ゼロクリア
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Returns the most recent non-zero error number from a reader, or 0 if no reader ever reported
    ''' one, because the result is only assigned when lErr is non-zero.
    ''' </summary>
    Private Function XlsToMdb2(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Long, ByVal lMsgEnd As Long) As Long

        On Error Resume Next
        Dim sUserCode As String = ""
        Dim lRowCount As Long
        Dim lCurrentRow As Long
        Dim lPage As Long
        Dim lLine As Long
        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim bEndKousyu As Boolean
        Dim bValUnitIsNull As Boolean
        Dim lUtiwakeNo, lDaikaNo As Long
        Dim lErr As Long

        ' Progress bar を表示
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("金抜設計書")
        With xlsSheet
            ' 行数
            lRowCount = .Rows.Count
            ' Page 1 is the page at row 86. lPage goes to the readers by value, so only this loop
            ' advances it.
            lPage = 1
            ' The readers share lLine by reference. Statement and table headers reset it to 1; the
            ' works reader never does, so its numbering runs on across pages.
            lLine = 1

            bEndKousyu = False
            bValUnitIsNull = False

            ' These are separate counters for statements and tables, each raised by its reader at
            ' every new heading. Each kind therefore gets ReportNo 1, 2, 3 in sheet order.
            lUtiwakeNo = 0
            lDaikaNo = 0

            ' Rows are zero-based in C1Excel, so starting at 86 with step 43 skips the first two
            ' pages (rows 0 to 85) and visits rows 86, 129, 172 and so on.
            For lCurrentRow = 86 To lRowCount Step 43
                ' sUserCode starts empty. XlsToMdbUtiwake and XlsToMdbDaika set it to the last
                ' heading they read, or to "END" when a statement closes. A page whose heading
                ' cell is empty therefore continues the statement or table that came before it.
                If ThatsNull(.Item(lCurrentRow + 2, 2).Text) Like "第*号内訳書" Or (.Item(lCurrentRow + 2, 2).Text = "" And sUserCode Like "第*号内訳書") Then
                    ' A heading such as 第3号内訳書 starts a new statement. An empty heading continues
                    ' the current statement only while sUserCode still holds a statement code.
                    lErr = XlsToMdbUtiwake(xlsSheet, lCurrentRow, lPage, lLine, lUtiwakeNo, sUserCode)
                ElseIf .Item(lCurrentRow + 2, 2).Text Like "第*号代価表" Or (.Item(lCurrentRow + 2, 2).Text = "" And sUserCode Like "第*号代価表") Then
                    ' bValUnitIsNull is handed over as the empty-total flag of XlsToMdbDaika and kept
                    ' here between pages.
                    lErr = XlsToMdbDaika(xlsSheet, lCurrentRow, lPage, lLine, lDaikaNo, sUserCode, bValUnitIsNull)
                Else
                    ' 内訳見出し 
                    If Not bEndKousyu Then
                        ' After a statement closes with "END", an empty heading matches neither
                        ' pattern and lands here. Once bEndKousyu is True, such pages add nothing
                        ' and lErr keeps its value from the last reader call.
                        lErr = XlsToMdbKousyu(xlsSheet, lCurrentRow, lPage, lLine, bEndKousyu)
                    End If
                End If
                ' A reader's error is kept as the result.
                If lErr <> 0 Then XlsToMdb2 = lErr
                ' The page counter advances for every page, including pages that write nothing, so
                ' PageNo tracks page position in the sheet. Progress example: row 215 of 430 rows
                ' with a 10 to 90 range gives Int(0.5 * 80) + 10 = 50.
                lPage = lPage + 1

                ' Progress bar を表示
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(CDbl(lCurrentRow) / CDbl(lRowCount) * (lMsgEnd - lMsgStart)) + lMsgStart)
            Next
        End With
    End Function

    ''' <summary>
    ''' Reads nine entries of four rows each, starting six rows below the page start, and writes
    ''' each as a ReportId eUtiwake, ReportNo 1 record. A ＊直接工事費＊ text in column 0 stops the page
    ''' and sets bEndKousyu, which keeps XlsToMdb2 from calling this again.
    ''' </summary>
    Private Function XlsToMdbKousyu(ByRef xlsSheet As C1.C1Excel.XLSheet, ByVal lSheetRow As Long, ByVal lPageNo As Long, ByRef lLineNo As Long, ByRef bEndKousyu As Boolean) As Long

        Dim eField As genumCol
        Dim sData(40) As String
        Dim sWork As String
        ' lNumLevel starts at 0 on each call and is not reset per entry. An entry with neither a
        ' number nor a name keeps the previous entry's level.
        Dim lNumLevel As Long

        With xlsSheet
            Dim i As Long
            ' Nine entries of four rows after the six-row offset use rows 6 to 41, inside one
            ' 43-row page.
            lSheetRow = lSheetRow + 6
            For i = 0 To 8
                If .Item(lSheetRow, 0).Text = "＊直接工事費＊" Then
                    bEndKousyu = True
                    Exit For
                End If
                ' Clearing the array keeps values from leaking between entries. Slots 18, 19 and
                ' 27 to 34 are then set to "0", so numeric fields are written as "0" rather than
                ' empty.
                Array.Clear(sData, 0, sData.Length)
                sData(18) = "0"
                sData(19) = "0"
                sData(27) = "0"
                sData(28) = "0"
                sData(29) = "0"
                sData(30) = "0"
                sData(31) = "0"
                sData(32) = "0"
                sData(33) = "0"
                sData(34) = "0"

                ' 番号(文字 'Col 0 or 1 から) 
                sData(genumCol.eNumber) = .Item(lSheetRow, 0).Text
                ' A number alone gives level 3; a name, checked below, raises it to 4.
                If Len(sData(genumCol.eNumber)) > 0 Then
                    lNumLevel = 3
                End If
                ' * * ... * * 単位当たり * * のチェック
                If Left$(sData(genumCol.eNameKou + lNumLevel), 1) = "＊" Then
                    ' With level 3, eNameKou + lNumLevel is slot 23 (eNumber), so a number
                    ' beginning with ＊ drops the entry to level -1 unless it also has a name. With
                    ' level 0 or 4, the slot read (20 or 24) has just been cleared, so the test
                    ' cannot match.
                    lNumLevel = -1
                End If
                ' 内訳名(col 1 から) 
                sData(genumCol.eName) = .Item(lSheetRow, 1).Text
                If Len(sData(genumCol.eName)) > 0 Then
                    ' A name always wins, even over the ＊ marker.
                    lNumLevel = 4
                End If
                ' 摘要  (col 6, 7, 8 ... Len(col ?)>0 と入れていく) 
                sData(genumCol.eRemark) = DeleteDoubleSpace(.Item(lSheetRow + 1, 6).Text)
                ' Remark pieces come from column 6 of the entry's second, third and fourth rows.
                ' Only the first join uses a line break: "A", "B", "C" become A, line break, "B
                ' C"; "A", "", "C" become A, line break, C.
                If Len(.Item(lSheetRow + 2, 6).Text) > 0 Then
                    If Len(sData(genumCol.eRemark)) = 0 Then
                        sData(genumCol.eRemark) = .Item(lSheetRow + 2, 6).Text
                    Else
                        sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 2, 6).Text
                    End If
                End If
                If Len(.Item(lSheetRow + 3, 6).Text) > 0 Then
                    If Len(sData(genumCol.eRemark)) = 0 Then
                        sData(genumCol.eRemark) = .Item(lSheetRow + 3, 6).Text
                    Else
                        If InStr(sData(genumCol.eRemark), vbCrLf) = 0 Then
                            sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 3, 6).Text
                        Else
                            sData(genumCol.eRemark) = sData(genumCol.eRemark) & " " & .Item(lSheetRow + 3, 6).Text
                        End If
                    End If
                End If
                ' Below level 4, the remark is folded into the number text on one line and
                ' cleared. Example: number "1" and remark "X" become "1 X".
                If lNumLevel < 4 And Len(sData(genumCol.eRemark)) > 0 Then
                    sData(genumCol.eNumber) = sData(genumCol.eNumber) & " " & Replace(sData(genumCol.eRemark), vbCrLf, " ")
                    sData(genumCol.eRemark) = ""
                End If
                ' 数量等
                If lNumLevel < 4 Then
                    ' Entries below level 4 are written as one lot (式) with quantity 1.
                    sData(genumCol.eUnit) = "式"
                    sData(genumCol.eQuant1) = "1"
                Else
                    sData(genumCol.eUnit) = DeleteDoubleSpace(.Item(lSheetRow + 3, 28).Text)
                    If Len(sData(genumCol.eUnit)) = 0 Then
                        ' An empty unit becomes a full-width space. The write loop passes the unit
                        ' untrimmed, so this placeholder survives.
                        sData(genumCol.eUnit) = "　"
                    End If
                    ' Format with only a string argument returns the text unchanged; anything
                    ' IsNumeric rejects is stored as "0".
                    sData(genumCol.eQuant1) = Format(.Item(lSheetRow + 3, 22).Text)
                    If Not IsNumeric(sData(genumCol.eQuant1)) Then
                        sData(genumCol.eQuant1) = "0"
                    End If

                End If
                ' 代価表Noを求める(Col 51 を読む)
                sWork = .Item(lSheetRow + 3, 51).Text
                ' The reference sits in column 51 of the entry's fourth row. Only a numeric
                ' extraction stores the number and sets the data type.
                If sWork Like "第*号内訳書" Then
                    sWork = GetNumInText(sWork)
                    If IsNumeric(sWork) Then
                        sData(genumCol.eUtiwakeNo) = sWork
                        ' 第,号内訳書
                        sData(genumCol.ePdfDataType) = 5
                    End If
                ElseIf sWork Like "第*号代価表" Then
                    ' Hyphens are removed before extraction, so "第1-2号代価表" reaches GetNumInText as
                    ' "第12号代価表".
                    sWork = Replace(sWork, "-", "")
                    sWork = GetNumInText(sWork)
                    If IsNumeric(sWork) Then
                        sData(genumCol.eDaikaNo) = sWork
                        ' 第,号代価表
                        sData(genumCol.ePdfDataType) = 6
                    End If
                Else
                    ' A row with no reference keeps ePdfDataType at "0" and slot 33 at "0".
                    sWork = ""
                End If
                ' 工事または数量の内訳書 
                sData(genumCol.eKoujiKousyu) = .Item(lSheetRow + 3, 44).Text

                ' Only levels 0 to 4 are written. A level -1 entry is skipped but still uses up a
                ' line number below.
                If lNumLevel >= 0 And lNumLevel <= 4 Then
                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eUtiwake)
                    gclsDbWork.AddData("ReportNo", 1)
                    gclsDbWork.AddData("LineNo", lLineNo)
                    gclsDbWork.AddData("PageNo", lPageNo)

                    ' Writes slots 18 to 39 under their gsColName names. Every slot except the
                    ' unit goes through Trim and DeleteDoubleSpace.
                    For eField = genumCol.eMusi To CType(39, genumCol)
                        If eField = genumCol.eUnit Then
                            gclsDbWork.AddData(gsColName(eField), sData(eField))
                        Else
                            gclsDbWork.AddData(gsColName(eField), DeleteDoubleSpace(Trim(sData(eField))))
                        End If
                    Next
                    gclsDbWork.AddUpdate()
                End If

                ' Line and row advance for skipped entries too, so LineNo reflects the entry's
                ' slot on the page.
                lLineNo = lLineNo + 1
                lSheetRow = lSheetRow + 4
            Next

        End With

        XlsToMdbKousyu = Err.Number

        If Err.Number <> 0 Then
            ShowError()
        End If

        'ゼロクリア
        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' Reads one statement page. When the heading cell has text, it writes a header record with
    ''' LineNo 0 and a new ReportNo, then reads up to nine four-row item entries. Without heading
    ''' text, only the items are read and appended to the current statement, under the same ReportNo
    ''' and continuing line count.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsSheet As C1.C1Excel.XLSheet, ByVal lSheetRow As Long, ByVal lPageNo As Long, ByRef lLineNo As Long, ByRef lReportNo As Long, ByRef sUserCode As String) As Long

        On Error Resume Next

        Dim eField As genumCol
        Dim sData(40) As String
        Dim sWork As String = ""
        Dim i As Long

        With xlsSheet
            If sUserCode = "END" And .Item(lSheetRow + 2, 2).Text = "" Then
                '何もしない 
                Exit Function
            Else
                ' 工事
                If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                    ' The header starts from the same "0" defaults as the items; slot 34 is set to
                    ' 5 just below rather than cleared to "0".
                    Array.Clear(sData, 0, sData.Length)
                    sData(18) = "0"
                    sData(19) = "0"
                    sData(27) = "0"
                    sData(28) = "0"
                    sData(29) = "0"
                    sData(30) = "0"
                    sData(31) = "0"
                    sData(32) = "0"
                    sData(33) = "0"
                    ' 内訳書 
                    sData(genumCol.ePdfDataType) = 5
                    ' 名称 ----------------------------------------------------
                    sData(genumCol.eName) = .Item(lSheetRow + 1, 16).Text
                    ' An empty statement name is stored as a full-width space.
                    If sData(genumCol.eName) = "" Then
                        sData(genumCol.eName) = "　"
                    End If
                    ' 摘要 リマークKを参照する(L=K-1)
                    sData(genumCol.eRemark) = DeleteDoubleSpace(.Item(lSheetRow + 1, 33).Text)
                    If Len(.Item(lSheetRow + 2, 33).Text) > 0 Then
                        If Len(sData(genumCol.eRemark)) = 0 Then
                            sData(genumCol.eRemark) = .Item(lSheetRow + 2, 33).Text
                        Else
                            sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 2, 33).Text
                        End If
                    End If
                    ' 摘要２
                    If Len(.Item(lSheetRow + 3, 33).Text) > 0 Then
                        If Len(sData(genumCol.eRemark)) = 0 Then
                            sData(genumCol.eRemark) = .Item(lSheetRow + 3, 33).Text
                        Else
                            If InStr(sData(genumCol.eRemark), vbCrLf) = 0 Then
                                sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 3, 33).Text
                            Else
                                sData(genumCol.eRemark) = sData(genumCol.eRemark) & " " & .Item(lSheetRow + 3, 33).Text
                            End If
                        End If
                    End If
                    ' 内訳書No ------------------------------------------------
                    sUserCode = .Item(lSheetRow + 2, 2).Text
                    If sUserCode Like "第*号内訳書" Then
                        sWork = GetNumInText(sUserCode)
                    End If
                    ' Slot 33 gets the number only if GetNumInText returns something numeric;
                    ' otherwise it stays "0".
                    If IsNumeric(sWork) Then
                        sData(genumCol.eUtiwakeNo) = sWork
                    End If
                    ' 数量
                    sData(genumCol.eQuant1) = 1
                    ' 単位
                    sData(genumCol.eUnit) = "式"

                    lReportNo = lReportNo + 1
                    lLineNo = 1

                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eMeisai)
                    gclsDbWork.AddData("ReportNo", lReportNo)
                    gclsDbWork.AddData("LineNo", 0)
                    gclsDbWork.AddData("PageNo", lPageNo)

                    For eField = genumCol.eMusi To CType(39, genumCol)
                        If eField = genumCol.eUnit Then
                            gclsDbWork.AddData(gsColName(eField), sData(eField))
                        Else
                            gclsDbWork.AddData(gsColName(eField), DeleteDoubleSpace(Trim(sData(eField))))
                        End If
                    Next
                    gclsDbWork.AddUpdate()
                End If

                ' 工事訖 
                lSheetRow = lSheetRow + 6
                ' Nine entries of four rows from six rows below the page start, the same grid as
                ' the works list.
                For i = 0 To 8
                    ' Text starting with ＊＊ in column 6 of an entry's third row closes the
                    ' statement. Setting "END" stops later empty-heading pages from being read as
                    ' part of it.
                    If Left$(.Item(lSheetRow + 2, 6).Text, 2) = "＊＊" Then
                        sUserCode = "END"
                        Exit For
                    End If
                    Array.Clear(sData, 0, sData.Length)
                    sData(18) = "0"
                    sData(19) = "0"
                    sData(27) = "0"
                    sData(28) = "0"
                    sData(29) = "0"
                    sData(30) = "0"
                    sData(31) = "0"
                    sData(32) = "0"
                    sData(33) = "0"
                    sData(34) = "0"
                    ' 名称 行　
                    sData(genumCol.eName) = .Item(lSheetRow, 1).Text
                    ' 摘要 ※Lだけ摘要が格納されている
                    sData(genumCol.eRemark) = DeleteDoubleSpace(.Item(lSheetRow + 1, 2).Text)
                    ' Item remarks have only two pieces, from column 2, so they hold at most one
                    ' line break.
                    If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                        If Len(sData(genumCol.eRemark)) = 0 Then
                            sData(genumCol.eRemark) = .Item(lSheetRow + 2, 2).Text
                        Else
                            sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 2, 2).Text
                        End If
                    End If
                    ' 単位 
                    sData(genumCol.eUnit) = DeleteDoubleSpace(.Item(lSheetRow + 3, 28).Text)
                    If Len(sData(genumCol.eUnit)) = 0 Then
                        sData(genumCol.eUnit) = "　"
                    End If
                    ' 数量 
                    sData(genumCol.eQuant1) = Format(.Item(lSheetRow + 3, 22).Text)
                    If Not IsNumeric(sData(genumCol.eQuant1)) Then
                        sData(genumCol.eQuant1) = "0"
                    End If
                    ' 代価表Noを求める(AZ行 or BB行にあり)
                    sWork = .Item(lSheetRow + 3, 51).Text
                    If sWork Like "第*号内訳書" Then
                        sWork = GetNumInText(sWork)
                        If IsNumeric(sWork) Then
                            sData(genumCol.eUtiwakeNo) = sWork
                            ' PDFデータタイプ 第,号内訳書
                            sData(genumCol.ePdfDataType) = 5
                        End If
                    ElseIf sWork Like "第*号代価表" Then
                        sWork = Replace(sWork, "-", "")
                        sWork = GetNumInText(sWork)
                        If IsNumeric(sWork) Then
                            sData(genumCol.eDaikaNo) = sWork
                            ' PDFデータタイプ 第,号代価表
                            sData(genumCol.ePdfDataType) = 6
                        End If
                    Else
                        ' Without a reference, the remark's line break becomes a space. Only rows
                        ' that reference another statement or table keep a two-line remark.
                        sData(genumCol.eRemark) = Replace(sData(genumCol.eRemark), vbCrLf, " ")
                    End If
                    ' 工事または数量の内訳書
                    sData(genumCol.eKoujiKousyu) = .Item(lSheetRow + 3, 46).Text
                    ' Rows without a name are not written, but they still take a line number.
                    If Len(sData(genumCol.eName)) > 0 Then
                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", genumReport.eMeisai)
                        gclsDbWork.AddData("ReportNo", lReportNo)
                        gclsDbWork.AddData("LineNo", lLineNo)
                        gclsDbWork.AddData("PageNo", lPageNo)
                        For eField = genumCol.eMusi To CType(39, genumCol)
                            If eField = genumCol.eUnit Then
                                gclsDbWork.AddData(gsColName(eField), sData(eField))
                            Else
                                gclsDbWork.AddData(gsColName(eField), DeleteDoubleSpace(Trim(sData(eField))))
                            End If
                        Next
                        gclsDbWork.AddUpdate()
                    End If
                    lLineNo = lLineNo + 1
                    lSheetRow = lSheetRow + 4
                Next
            End If ' sUserCode = END
        End With

        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then
            ShowError()
        End If

        'ゼロクリア
        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' Reads one price-table page. With heading text, it writes a header whose quantity and unit
    ''' come from the table's total row, then reads twelve three-row entries. Without heading text,
    ''' only entries are read and appended to the current table. Nothing here sets "END", so
    ''' empty-heading pages keep continuing the table until a new heading arrives.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsSheet As C1.C1Excel.XLSheet, ByVal lSheetRow As Long, ByVal lPageNo As Long, ByRef lLineNo As Long, ByRef lReportNo As Long, ByRef sUserCode As String, ByRef bValUnitIsNull As Boolean) As Long

        On Error Resume Next

        Dim eField As genumCol
        Dim sData(40) As String
        Dim sWork As String = ""
        Dim i, j As Long

        With xlsSheet
            If sUserCode = "END" And .Item(lSheetRow + 2, 2).Text = "" Then
                '何もしない 
                Exit Function
            Else
                ' 代価表 ------------------------------------------------
                If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                    ' The empty-total flag is cleared only at a new heading. It stays set through
                    ' the table's continuation pages because XlsToMdb2 holds it.
                    bValUnitIsNull = False
                    Array.Clear(sData, 0, sData.Length)
                    sData(18) = "0"
                    sData(19) = "0"
                    sData(27) = "0"
                    sData(28) = "0"
                    sData(29) = "0"
                    sData(30) = "0"
                    sData(31) = "0"
                    sData(32) = "0"
                    sData(33) = "0"
                    sData(34) = 6

                    ' 名称 ------------------------------------------------
                    sData(genumCol.eName) = .Item(lSheetRow + 1, 15).Text
                    ' 摘要 リマークKを参照する(L=K-1) ---------------------
                    sData(genumCol.eRemark) = DeleteDoubleSpace(.Item(lSheetRow + 1, 33).Text)
                    If Len(.Item(lSheetRow + 2, 33).Text) > 0 Then
                        If Len(sData(genumCol.eRemark)) = 0 Then
                            sData(genumCol.eRemark) = .Item(lSheetRow + 2, 33).Text
                        Else
                            sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 2, 33).Text
                        End If
                    End If
                    ' 摘要２
                    If Len(.Item(lSheetRow + 3, 52).Text) > 0 Then
                        ' The third remark piece comes from column 52, not column 33.
                        If Len(sData(genumCol.eRemark)) = 0 Then
                            sData(genumCol.eRemark) = .Item(lSheetRow + 3, 52).Text
                        Else
                            If InStr(sData(genumCol.eRemark), vbCrLf) = 0 Then
                                sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 3, 52).Text
                            Else
                                sData(genumCol.eRemark) = sData(genumCol.eRemark) & " " & .Item(lSheetRow + 3, 52).Text
                            End If
                        End If
                    End If
                    ' 代価表No --------------------------------------------
                    sUserCode = .Item(lSheetRow + 2, 2).Text
                    If sUserCode Like "第*号代価表" Then
                        sWork = Replace(sUserCode, "-", "")
                        sWork = GetNumInText(sWork)
                    End If
                    If IsNumeric(sWork) Then
                        sData(genumCol.eDaikaNo) = sWork
                    End If
                    ' 数量
                    sData(genumCol.eQuant1) = "1"
                    ' 単位
                    sData(genumCol.eUnit) = "　"
                    ' 数量を求める(
                    For i = 7 To 41 Step 3
                        ' Scans column 1 at offsets 7, 10, … 40. A total row gives the quantity
                        ' from column 19 and the unit from column 25. A 単位当り row gives only the
                        ' unit, leaving the quantity at 1. An empty total quantity sets the flag,
                        ' which zeroes every entry's quantity in this table.
                        If .Item(lSheetRow + i, 1).Text = "＊＊＊合計＊＊＊" Then
                            If .Item(lSheetRow + i, 19).Text <> "" Then
                                sData(genumCol.eQuant1) = .Item(lSheetRow + i, 19).Text
                            Else
                                bValUnitIsNull = True
                            End If

                            sData(genumCol.eUnit) = Trim(.Item(lSheetRow + i, 25).Text)
                            Exit For
                        End If

                        If .Item(lSheetRow + i, 1).Text = "＊＊単位当り＊＊" Then
                            sData(genumCol.eUnit) = Trim(.Item(lSheetRow + i, 25).Text)
                            Exit For
                        End If
                    Next
                    ' The loop ends with i = 43 when no marker was found. Up to five following
                    ' pages (j = 43 to 215) are then scanned at the same offsets. A total found
                    ' there is taken through Format without the empty check, and the flag is not
                    ' set.
                    If i > 41 Then
                        For j = 43 To 43 * 5 Step 43
                            '２ページ目、３ページ目の数量を求める(
                            For i = 7 To 41 Step 3
                                If .Item(lSheetRow + j + i, 1).Text = "＊＊＊合計＊＊＊" Then
                                    sData(genumCol.eQuant1) = Format(.Item(lSheetRow + j + i, 19).Text)
                                    sData(genumCol.eUnit) = Trim(.Item(lSheetRow + j + i, 25).Text)
                                    Exit For
                                End If

                                If .Item(lSheetRow + j + i, 1).Text = "＊＊単位当り＊＊" Then
                                    sData(genumCol.eUnit) = Trim(.Item(lSheetRow + j + i, 25).Text)
                                    Exit For
                                End If
                            Next
                            ' i ≤ 41 means a marker was found on page j, so the search stops
                            ' there.
                            If i <= 41 Then
                                Exit For
                            End If
                        Next
                    End If


                    lReportNo = lReportNo + 1

                    lLineNo = 1

                    gclsDbWork.AddNew("PdfStreamHead")
                    gclsDbWork.AddData("ReportId", genumReport.eDaika1)
                    gclsDbWork.AddData("ReportNo", lReportNo)
                    gclsDbWork.AddData("LineNo", 0)
                    gclsDbWork.AddData("PageNo", lPageNo)

                    For eField = genumCol.eMusi To CType(39, genumCol)
                        If eField = genumCol.eUnit Then
                            gclsDbWork.AddData(gsColName(eField), sData(eField))
                        Else
                            gclsDbWork.AddData(gsColName(eField), DeleteDoubleSpace(Trim(sData(eField))))
                        End If
                    Next
                    gclsDbWork.AddUpdate()
                End If
                '
                '　工事費 ------------------------------------------------
                '
                lSheetRow = lSheetRow + 6
                ' Twelve entries of three rows from six rows below the page start use rows 6 to 41
                ' of the page.
                For i = 0 To 11
                    Array.Clear(sData, 0, sData.Length)
                    sData(18) = "0"
                    sData(19) = "0"
                    sData(27) = "0"
                    sData(28) = "0"
                    sData(29) = "0"
                    sData(30) = "0"
                    sData(31) = "0"
                    sData(32) = "0"
                    sData(33) = "0"
                    sData(34) = "0"

                    ' 名称
                    sData(genumCol.eName) = .Item(lSheetRow, 1).Text

                    ' 摘要
                    sData(genumCol.eRemark) = DeleteDoubleSpace(.Item(lSheetRow + 1, 2).Text)
                    If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                        If Len(sData(genumCol.eRemark)) = 0 Then
                            sData(genumCol.eRemark) = .Item(lSheetRow + 2, 2).Text
                        Else
                            sData(genumCol.eRemark) = sData(genumCol.eRemark) & vbCrLf & .Item(lSheetRow + 2, 2).Text
                        End If
                    End If
                    ' 単位
                    sData(genumCol.eUnit) = DeleteDoubleSpace(.Item(lSheetRow + 1, 25).Text)
                    If Len(sData(genumCol.eUnit)) = 0 Then
                        sData(genumCol.eUnit) = "　"
                    End If
                    ' 数量
                    sData(genumCol.eQuant1) = Format(.Item(lSheetRow + 1, 19).Text)
                    If Not IsNumeric(sData(genumCol.eQuant1)) Then
                        sData(genumCol.eQuant1) = "0"
                    End If
                    ' A table whose total had no quantity writes every entry with quantity "0",
                    ' including entries on its continuation pages.
                    If bValUnitIsNull Then
                        sData(genumCol.eQuant1) = "0"
                    End If
                    ' 代価表Noを求める(AY行 or BA行にあり)
                    sWork = .Item(lSheetRow, 50).Text

                    ' The entry's reference is read from column 50 of its first row, and numbers
                    ' are extracted the same way as for statement items.
                    If sWork Like "第*号内訳書" Then
                        sWork = GetNumInText(sWork)
                        If IsNumeric(sWork) Then
                            sData(genumCol.eUtiwakeNo) = sWork
                            ' PDFデータタイプ 第,号内訳書
                            sData(genumCol.ePdfDataType) = 5
                        End If
                    ElseIf sWork Like "第*号代価表" Then
                        sWork = Replace(sWork, "-", "")
                        sWork = GetNumInText(sWork)
                        If IsNumeric(sWork) Then
                            sData(genumCol.eDaikaNo) = sWork
                            ' PDFデータタイプ 第,号代価表
                            sData(genumCol.ePdfDataType) = 6
                        End If
                    Else
                        ' As in statements, a line break is kept only on rows that carry a
                        ' reference.
                        sData(genumCol.eRemark) = Replace(sData(genumCol.eRemark), vbCrLf, " ")
                    End If
                    ' 工事または数量の内訳書
                    sData(genumCol.eKoujiKousyu) = .Item(lSheetRow + 2, 44).Text

                    ' Nameless rows are skipped but keep their line number.
                    If Len(sData(genumCol.eName)) > 0 Then
                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", genumReport.eDaika1)
                        gclsDbWork.AddData("ReportNo", lReportNo)
                        gclsDbWork.AddData("LineNo", lLineNo)
                        gclsDbWork.AddData("PageNo", lPageNo)

                        For eField = genumCol.eMusi To CType(39, genumCol)
                            If eField = genumCol.eUnit Then
                                gclsDbWork.AddData(gsColName(eField), sData(eField))
                            Else
                                gclsDbWork.AddData(gsColName(eField), DeleteDoubleSpace(Trim(sData(eField))))
                            End If
                        Next
                        gclsDbWork.AddUpdate()
                    End If
                    lLineNo = lLineNo + 1
                    ' The step is three rows per entry here, against four in the other readers.
                    lSheetRow = lSheetRow + 3
                Next
            End If ' sUserCode = "END"
        End With

        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then
            ShowError()
        End If

        'ゼロクリア
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function
End Class
