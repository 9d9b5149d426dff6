' Imports cost reports from a C1Excel workbook into the work database, one sheet per XlsToMdb
' call. XlsToMdb picks a reader by the sheet name or by the title in cell (3,6) and gives it a
' slice of the progress bar. It then runs SetMdbStreamHeadUpperStand for the 内訳書 and 単価表 report
' ids. Each reader walks its sheet in four-row blocks, packs one record's cells into a 41-slot
' string array and passes it to SaveDBLineData with a report id, report number, line number and
' page number. XlsToMdbInitType writes PdfStreamHead rows with ReportNo -1, which is why the 内訳書
' and 単価表 readers turn a MAX(ReportNo) of -1 into 0.
Imports C1.C1Excel

Public Class ExcelReportImporter2

    ''' <summary>
    ''' Count of XlsToMdb calls on this instance, used to place each sheet's progress slice. Only
    ''' New resets it, so it assumes one call per sheet, in sheet order.
    ''' </summary>
    Private mlCalcSheetCount As Integer

    Public Sub GetFileNames(ByRef sFileNames() As String)

        On Error Resume Next

        ' ReDim replaces whatever array the caller passed, leaving a single entry.
        ReDim sFileNames(0)

        sFileNames(0) = ""

    End Sub

    Public Sub GetSheetNames(ByRef sSheetNames() As String)

        On Error Resume Next

        ReDim sSheetNames(0)

        sSheetNames(0) = "*"

    End Sub

    ''' <summary>
    ''' There is no ReDim, so the caller must already have sized the array for row 1 and every
    ''' genumReport column used here. A failed write is swallowed by On Error Resume Next. Row 1
    ''' holds the same numbered forms that XlsToMdbInitType writes as hName.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        On Error Resume Next

        sDocumentNames(0, genumReport.eUtiwake) = "経費計算書"
        sDocumentNames(0, genumReport.eMeisai) = "内訳書"
        sDocumentNames(1, genumReport.eMeisai) = "第,号内訳書"
        sDocumentNames(0, genumReport.eDaika1) = "単価表"
        sDocumentNames(1, genumReport.eDaika1) = "第,号単価表"

    End Sub

    ''' <summary>
    ''' Writes one format row each for eMeisai, eDaika1 and eDaika2. ReportNo, LineNo and PageNo are
    ''' all -1, which keeps these rows below any real report number when MAX(ReportNo) is taken.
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

    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer

        On Error Resume Next

        Dim lMsgStart As Integer
        Dim lMsgEnd As Integer

        Dim lResult As Integer

        ' Each sheet gets an equal share of the 0–100 progress range. With 3 sheets, Int(100 / 3)
        ' = 33, so the calls get 0–33, 33–66 and 66–100.
        lMsgStart = Int(100 / xlsBook.Sheets.Count) * (mlCalcSheetCount)

        ' The last sheet always ends at 100, so the part of the range that Int drops lands in its
        ' slice.
        If mlCalcSheetCount = xlsBook.Sheets.Count - 1 Then
            lMsgEnd = 100
        Else
            lMsgEnd = Int(100 / xlsBook.Sheets.Count) * (mlCalcSheetCount + 1)
        End If

        ' The counter is incremented before dispatch, so a sheet whose reader fails still moves
        ' later sheets on to their own slices.
        mlCalcSheetCount += 1

        ' 本工事 is matched by name alone, and XlsToMdbKeihi opens that sheet itself. Other sheets
        ' are matched by their cell (3,6) title with half-width spaces removed. A sheet that
        ' matches neither leaves lResult at 0 and saves nothing.
        If sSheetName = "本工事" Then

            lResult = XlsToMdbKeihi(xlsBook, "経費計算書を読込中...", "3/4", lMsgStart, lMsgEnd)

        ElseIf Replace(xlsBook.Sheets(sSheetName)(3, 6).Text, " ", "") = "内訳書" Then

            lResult = XlsToMdbUtiwake(xlsBook, sSheetName, "内訳書を読込中...", "3/4", lMsgStart, lMsgEnd)

        ElseIf Replace(xlsBook.Sheets(sSheetName)(3, 6).Text, " ", "") = "単価表" Then

            lResult = XlsToMdbDaika(xlsBook, sSheetName, "単価表を読込中...", "3/4", lMsgStart, lMsgEnd)

        End If

        ' Runs after every sheet, including sheets that matched no reader.
        SetMdbStreamHeadUpperStand(genumReport.eMeisai)
        SetMdbStreamHeadUpperStand(genumReport.eDaika1)

        XlsToMdb = lResult

        If Err.Number <> 0 Then

            ShowError()

        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' Reads the 本工事 sheet as one flat list under eUtiwake, report number 1. Each line takes four
    ''' rows, and its values are in the fourth. The sheet is paged every 42 rows. Reading stops at
    ''' the 直接工事費計 row or three rows before the sheet's end.
    ''' </summary>
    Private Function XlsToMdbKeihi(ByRef xlsBook As C1XLBook, _
                                   ByVal sMsg1 As String, _
                                   ByVal sMsg2 As String, _
                                   ByVal lMsgStart As Integer, _
                                   ByVal lMsgEnd As Integer) As Integer


        On Error Resume Next

        Dim xlsSheet As XLSheet
        Dim lRowCnt As Integer
        Dim lRowIndex As Integer
        Dim lPageNo As Integer
        Dim lLineNo As Integer
        Dim avString(40) As String
        Dim sValue1 As String

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("本工事")


        With xlsSheet
            lRowCnt = .Rows.Count

            lPageNo = 1
            lLineNo = 1

            ' Starting at 2 puts the first data row at 5. The data row is always lRowIndex + 3,
            ' and the row above it is lRowIndex + 2.
            lRowIndex = 2

            While lRowIndex < lRowCnt - 3

                If InStr(.Item(lRowIndex + 3, 1).Text, "直接工事費計") > 0 Then
                    Exit While
                End If

                ' The array is reused for every line. Clearing it stops values from the previous
                ' line leaking into slots this line leaves unset.
                Array.Clear(avString, 0, avString.Length)

                ' 金額
                avString(18) = "0"
                avString(19) = "0"

                ' 予算
                avString(27) = "0"
                avString(28) = "0"
                avString(29) = "0"
                avString(30) = "0"
                avString(31) = "0"
                avString(32) = "0"

                'ページ数
                avString(33) = "0"
                avString(34) = "0"

                ' The name sits in column 0, 1 or 2 by level. Column 0 fills slots 22–24, column 1
                ' fills 23–24, and column 2 fills only 24, so slot 24 holds the deepest name
                ' present. A 本工事費 heading leaves slot 24 empty, so that line is not saved.
                If .Item(lRowIndex + 3, 0).Text <> "" Then
                    If Replace(.Item(lRowIndex + 3, 0).Text, " ", "") <> "本工事費" Then
                        avString(22) = .Item(lRowIndex + 3, 0).Text
                        avString(23) = .Item(lRowIndex + 3, 0).Text
                        avString(24) = .Item(lRowIndex + 3, 0).Text
                    End If
                Else
                    If .Item(lRowIndex + 3, 1).Text <> "" Then
                        avString(23) = .Item(lRowIndex + 3, 1).Text
                        avString(24) = .Item(lRowIndex + 3, 1).Text
                    ElseIf .Item(lRowIndex + 3, 2).Text <> "" Then
                        avString(24) = .Item(lRowIndex + 3, 2).Text
                    End If
                End If

                ' Normalises a spaced spelling of the total label. An unspaced 直接工事費計 in column 1
                ' has already ended the loop.
                If Replace(avString(23), " ", "") = "直接工事費計" Then
                    avString(23) = "直接工事費計"
                    avString(24) = "直接工事費計"
                End If

                avString(25) = Trim(.Item(lRowIndex + 3, 3).Text)
                avString(26) = Trim(.Item(lRowIndex + 3, 5).Text)
                avString(27) = ThatsNullNum(.Item(lRowIndex + 3, 4).Text)

                ' Column 8 names the sheet this line refers to. Slot 34 becomes 5 for a 内訳書
                ' reference or 6 for a 単価表 reference, the same codes the other two readers give
                ' their header records. Slot 33 takes the number GetNumInText finds.
                sValue1 = Replace(Trim(.Item(lRowIndex + 3, 8).Text), " ", "")

                If sValue1 Like "第*号内訳書" Then
                    sValue1 = GetNumInText(sValue1)
                    avString(33) = sValue1
                    avString(34) = 5
                ElseIf sValue1 Like "第*号単価表" Then
                    ' Hyphens are removed before GetNumInText reads the number.
                    sValue1 = Replace(sValue1, "-", "")
                    sValue1 = GetNumInText(sValue1)
                    avString(33) = sValue1
                    avString(34) = 6

                    ' A (夜間) mark in column 4 of the row above is appended to the name unless the
                    ' name already contains 夜間.
                    If Trim(.Item(lRowIndex + 2, 4).Text) = "(夜間)" Then
                        If InStr(avString(25), "夜間") = 0 Then
                            avString(25) = avString(25) & " (夜間)"
                        End If
                    End If

                ElseIf sValue1 Like "共通第*号" Then

                    ' Common references carry no sheet number. The mark is appended without the
                    ' duplicate check, the full column 8 text is added to the name, and slots 33
                    ' and 34 become 0.
                    If Trim(.Item(lRowIndex + 2, 4).Text) = "(夜間)" Then
                        avString(25) = avString(25) & " (夜間)"
                    End If

                    avString(25) = avString(25) & " " & Trim(.Item(lRowIndex + 3, 8).Text)
                    avString(33) = 0
                    avString(34) = 0

                End If

                ' Array.Clear left slot 35 empty, so it takes column 8 of the row above.
                If avString(35) = "" Then
                    avString(35) = Trim(.Item(lRowIndex + 2, 8).Text)
                End If


                ' Lines with an empty slot 24 are not saved, but lLineNo still advances. Saved
                ' line numbers therefore follow sheet position and can have gaps.
                If avString(24) <> "" Then
                    SaveDBLineData(genumReport.eUtiwake, 1, lLineNo, lPageNo, avString)
                End If

                lLineNo += 1


                lRowIndex += 4

                ' Blocks start at 2, 6, …, 38, giving ten per page. At 42 the page number rises
                ' and two rows are skipped to 44, so each page starts 2 rows into its 42-row
                ' block, just like the first page. The same happens at 84 → 86.
                If lRowIndex Mod 42 = 0 Then
                    lPageNo += 1
                    lRowIndex += 2
                End If


            End While


        End With

        xlsSheet = Nothing

        ' On Error Resume Next keeps the loop running past failed cells. The last error number is
        ' returned.
        XlsToMdbKeihi = Err.Number

        If Err.Number <> 0 Then

            ShowError()

        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, _
                                     ByRef sSheetName As String, _
                                     ByVal sMsg1 As String, _
                                     ByVal sMsg2 As String, _
                                     ByVal lMsgStart As Integer, _
                                     ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        Dim xlsSheet As XLSheet

        Dim lRowCnt As Integer
        Dim lRowIndex As Integer
        Dim sValue1 As String
        Dim lPageNo As Integer
        Dim lReportNo As Integer
        Dim lLineNo As Integer
        Dim avString(40) As String
        Dim sOldNum As String

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets(sSheetName)


        With xlsSheet
            lRowCnt = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            lRowIndex = 3

            sOldNum = ""
            ' Numbering continues from the highest eMeisai ReportNo already stored. When only the
            ' format row exists, -1 becomes 0 and the first header becomes report 1.
            lReportNo = Convert.ToInt32(gclsDbWork.ExecuteScalarNum( _
            "SELECT MAX(ReportNo)" & _
            " FROM PdfStreamHead" & _
            " WHERE ReportId=" & genumReport.eMeisai))

            If lReportNo = -1 Then
                lReportNo = 0
            End If



            While lRowIndex < lRowCnt - 1

                ' A 計 data row ends the breakdown, and the For loop then scans forward for the
                ' next 内訳書 title. If none is found, For leaves lRowIndex at lRowCnt and the While
                ' loop ends.
                If Replace(.Item(lRowIndex + 3, 0).Text, " ", "") = "計" Then

                    For lRowIndex = lRowIndex + 4 To lRowCnt - 1
                        If Replace(.Item(lRowIndex, 6).Text, " ", "") = "内訳書" Then
                            Exit For
                        End If
                    Next

                    If lRowIndex >= lRowCnt Then Exit While

                End If

                ' Depending on where the previous step landed, the title is on lRowIndex or three
                ' rows below it. Adding 3 aligns lRowIndex to the header's first row.
                If Replace(.Item(lRowIndex, 6).Text, " ", "") = "内訳書" Or Replace(.Item(lRowIndex + 3, 6).Text, " ", "") = "内訳書" Then

                    If Replace(.Item(lRowIndex + 3, 6).Text, " ", "") = "内訳書" Then
                        lRowIndex += 3
                    End If

                    ' The row fraction is scaled into this sheet's slice. For example, row 50 of
                    ' 200 in a 33–66 slice gives Int(0.25 × 33) + 33 = 41.
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int((lRowIndex / lRowCnt) * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Array.Clear(avString, 0, avString.Length)

                    ' 金額
                    avString(18) = "0"
                    avString(19) = "0"

                    ' 予算
                    avString(27) = "0"
                    avString(28) = "0"
                    avString(29) = "0"
                    avString(30) = "0"
                    avString(31) = "0"
                    avString(32) = "0"

                    'ページ数
                    avString(33) = "0"

                    avString(34) = "5"
                    ' Mid starts two characters past 号. For the title 第3号 土工 it skips 号 and the
                    ' space, so slot 24 gets 土工. The text before 号 feeds slot 33.
                    If InStr(.Item(lRowIndex, 0).Text, "号") > 0 Then
                        avString(24) = Trim(Mid(.Item(lRowIndex, 0).Text, InStr(.Item(lRowIndex, 0).Text, "号") + 2))
                    End If
                    avString(25) = Trim(.Item(lRowIndex + 2, 1).Text)
                    ' The header is recorded as a single lump-sum line: unit 式, quantity 1.
                    avString(26) = "式"
                    avString(27) = "1"

                    If InStr(.Item(lRowIndex, 0).Text, "号") > 0 Then
                        avString(33) = GetNumInText(Left(.Item(lRowIndex, 0).Text, InStr(.Item(lRowIndex, 0).Text, "号") - 1))
                    End If

                    If sOldNum = avString(33) Then
                        lPageNo += 1

                    Else
                        lPageNo += 1
                        lReportNo += 1
                        lLineNo = 1
                        SaveDBLineData(genumReport.eMeisai, lReportNo, 0, lPageNo, avString)
                        sOldNum = avString(33)

                    End If

                    lRowIndex += 4

                End If

                ' This runs on every pass. A 計 row is left for the total scan at the top of the
                ' next pass, and lRowIndex stays put.
                Select Case Replace(.Item(lRowIndex + 3, 0).Text, " ", "")

                    Case "計"

                    Case Else

                        Array.Clear(avString, 0, avString.Length)

                        ' 金額
                        avString(18) = "0"
                        avString(19) = "0"

                        ' 予算
                        avString(27) = "0"
                        avString(28) = "0"
                        avString(29) = "0"
                        avString(30) = "0"
                        avString(31) = "0"
                        avString(32) = "0"

                        'ページ数
                        avString(33) = "0"
                        avString(34) = "0"

                        ' Slots 24, 25, 26 and 27 come from columns 0, 1, 3 and 2 of the data row.
                        ' The reference comes from column 6. The 夜間 mark and slot 35 come from
                        ' columns 2 and 6 of the row above.
                        avString(24) = Trim(.Item(lRowIndex + 3, 0).Text)
                        avString(25) = Trim(.Item(lRowIndex + 3, 1).Text)
                        avString(26) = Trim(.Item(lRowIndex + 3, 3).Text)
                        avString(27) = ThatsNullNum(.Item(lRowIndex + 3, 2).Text)

                        sValue1 = Replace(.Item(lRowIndex + 3, 6).Text, " ", "")

                        If sValue1 Like "第*号内訳書" Then
                            sValue1 = GetNumInText(sValue1)
                            avString(33) = sValue1
                            avString(34) = 5
                        ElseIf sValue1 Like "第*号単価表" Then
                            sValue1 = Replace(sValue1, "-", "")
                            sValue1 = GetNumInText(sValue1)
                            avString(33) = sValue1
                            avString(34) = 6

                            If Trim(.Item(lRowIndex + 2, 2).Text) = "(夜間)" Then
                                If InStr(avString(25), "夜間") = 0 Then
                                    avString(25) = avString(25) & " (夜間)"
                                End If
                            End If

                        ElseIf sValue1 Like "共通第*号" Then

                            If Trim(.Item(lRowIndex + 2, 2).Text) = "(夜間)" Then
                                avString(25) = avString(25) & " (夜間)"
                            End If

                            avString(25) = avString(25) & " " & Trim(.Item(lRowIndex + 3, 6).Text)
                            avString(33) = 0
                            avString(34) = 0

                        End If

                        If avString(35) = "" Then
                            avString(35) = Trim(.Item(lRowIndex + 2, 6).Text)
                        End If

                        ' Empty and 計 names are not saved, but lLineNo still advances.
                        Select Case avString(24)
                            Case "", "計"
                            Case Else
                                SaveDBLineData(genumReport.eMeisai, lReportNo, lLineNo, lPageNo, avString)
                        End Select

                        lLineNo += 1
                        lRowIndex += 4


                End Select


            End While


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

    ''' <summary>
    ''' Reads a 単価表 sheet of numbered tables under eDaika1, using the same header and line walk as
    ''' XlsToMdbUtiwake. A table also ends at a 諸雑費 row, and headers carry code 6. The header's unit
    ''' and quantity come from the row below its title.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, _
                                   ByRef sSheetName As String, _
                                   ByVal sMsg1 As String, _
                                   ByVal sMsg2 As String, _
                                   ByVal lMsgStart As Integer, _
                                   ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        Dim xlsSheet As XLSheet
        Dim lRowCnt As Integer
        Dim lRowIndex As Integer
        Dim lPageNo As Integer
        Dim lReportNo As Integer
        Dim lLineNo As Integer
        Dim avString(40) As String
        Dim sValue1 As String

        Dim sOldNum As String

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets(sSheetName)


        With xlsSheet
            lRowCnt = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            lRowIndex = 3
            sOldNum = ""

            ' Continues the eDaika1 numbering the same way; -1 from the format row becomes 0.
            lReportNo = Convert.ToInt32(gclsDbWork.ExecuteScalarNum( _
            "SELECT MAX(ReportNo)" & _
            " FROM PdfStreamHead" & _
            " WHERE ReportId=" & genumReport.eDaika1))

            If lReportNo = -1 Then
                lReportNo = 0
            End If


            While lRowIndex < lRowCnt - 1

                ' At the top of a pass, a 計 or 諸雑費 data row starts the scan for the next 単価表
                ' title.
                If Replace(.Item(lRowIndex + 3, 0).Text, " ", "") = "計" Or _
                   Replace(.Item(lRowIndex + 3, 0).Text, " ", "") = "諸雑費" Then

                    For lRowIndex = lRowIndex + 4 To lRowCnt - 1
                        If Replace(.Item(lRowIndex, 6).Text, " ", "") = "単価表" Then
                            Exit For
                        End If
                    Next

                    If lRowIndex >= lRowCnt Then Exit While

                End If

                If Replace(.Item(lRowIndex, 6).Text, " ", "") = "単価表" Or _
                   Replace(.Item(lRowIndex + 3, 6).Text, " ", "") = "単価表" Then


                    If Replace(.Item(lRowIndex + 3, 6).Text, " ", "") = "単価表" Then
                        lRowIndex += 3
                    End If

                    gclsXls.ProgressSub(sMsg1, sMsg2, Int((lRowIndex / lRowCnt) * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Array.Clear(avString, 0, avString.Length)

                    ' 金額
                    avString(18) = "0"
                    avString(19) = "0"

                    ' 予算
                    avString(27) = "0"
                    avString(28) = "0"
                    avString(29) = "0"
                    avString(30) = "0"
                    avString(31) = "0"
                    avString(32) = "0"

                    'ページ数
                    avString(33) = "0"

                    avString(34) = "6"
                    If InStr(.Item(lRowIndex, 0).Text, "号") > 0 Then
                        avString(24) = Trim(Mid(.Item(lRowIndex, 0).Text, InStr(.Item(lRowIndex, 0).Text, "号") + 2))
                    End If
                    avString(25) = Trim(.Item(lRowIndex + 2, 1).Text)
                    ' 当り is removed from column 6 of the row below the title, so m3当り becomes m3.
                    ' Column 5 of that row gives the quantity through ThatsNullNum.
                    avString(26) = Trim(Replace(.Item(lRowIndex + 1, 6).Text, "当り", ""))
                    avString(27) = ThatsNullNum(.Item(lRowIndex + 1, 5).Text)

                    If InStr(.Item(lRowIndex, 0).Text, "号") > 0 Then
                        avString(33) = GetNumInText(Left(.Item(lRowIndex, 0).Text, InStr(.Item(lRowIndex, 0).Text, "号") - 1))
                    End If

                    If sOldNum = avString(33) Then
                        lPageNo += 1

                    Else
                        lPageNo += 1
                        lReportNo += 1
                        lLineNo = 1
                        SaveDBLineData(genumReport.eDaika1, lReportNo, 0, lPageNo, avString)
                        sOldNum = avString(33)

                    End If

                    lRowIndex += 4

                End If

                ' This Select skips only 計. The 諸雑費 test exists only at the top of the loop.
                Select Case Replace(.Item(lRowIndex + 3, 0).Text, " ", "")

                    Case "計"

                    Case Else

                        Array.Clear(avString, 0, avString.Length)

                        ' 金額
                        avString(18) = "0"
                        avString(19) = "0"

                        ' 予算
                        avString(27) = "0"
                        avString(28) = "0"
                        avString(29) = "0"
                        avString(30) = "0"
                        avString(31) = "0"
                        avString(32) = "0"

                        'ページ数
                        avString(33) = "0"
                        avString(34) = "0"

                        avString(24) = Trim(.Item(lRowIndex + 3, 0).Text)
                        avString(25) = Trim(.Item(lRowIndex + 3, 1).Text)
                        avString(26) = Trim(.Item(lRowIndex + 3, 3).Text)
                        avString(27) = ThatsNullNum(.Item(lRowIndex + 3, 2).Text)
                        sValue1 = Trim(Replace(.Item(lRowIndex + 3, 6).Text, " ", ""))

                        If sValue1 Like "第*号内訳書" Then
                            sValue1 = GetNumInText(sValue1)
                            avString(33) = sValue1
                            avString(34) = 5
                        ElseIf sValue1 Like "第*号単価表" Then
                            sValue1 = Replace(sValue1, "-", "")
                            sValue1 = GetNumInText(sValue1)
                            avString(33) = sValue1
                            avString(34) = 6

                            If Trim(.Item(lRowIndex + 2, 2).Text) = "(夜間)" Then
                                If InStr(avString(25), "夜間") = 0 Then
                                    avString(25) = avString(25) & " (夜間)"
                                End If
                            End If

                        ElseIf sValue1 Like "共通第*号" Then

                            If Trim(.Item(lRowIndex + 2, 2).Text) = "(夜間)" Then
                                avString(25) = avString(25) & " (夜間)"
                            End If

                            avString(25) = avString(25) & " " & Trim(.Item(lRowIndex + 3, 6).Text)
                            avString(33) = 0
                            avString(34) = 0

                        End If

                        If avString(35) = "" Then
                            avString(35) = Trim(.Item(lRowIndex + 2, 6).Text)
                        End If

                        ' Only an empty name stops the save here, because 計 rows never reach this
                        ' point.
                        If avString(24) <> "" Then
                            SaveDBLineData(genumReport.eDaika1, lReportNo, lLineNo, lPageNo, avString)
                        End If

                        lLineNo += 1
                        lRowIndex += 4


                End Select


            End While


        End With

        xlsSheet = Nothing

        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then

            ShowError()

        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' Starting at 0 gives the first XlsToMdb call the slice that begins at 0.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        mlCalcSheetCount = 0

    End Sub

End Class
