' Imports the same breakdown summary from the 工事数量総括表 sheet of a C1Excel workbook into
' PdfStreamHead records through gclsDbWork. The Get*Names methods give the caller the expected
' file, sheet and document labels, and XlsToMdbInitType adds the eDaika1 setup record. XlsToMdb
' hands only that sheet to XlsToMdbUtiwake. That routine splits column 0 into line-feed separated
' parts, whose fourth part carries the item level, takes values from columns 1 to 3, and skips the
' page-break rows every 13 rows.
Option Strict Off
Option Explicit On
Imports C1.C1Excel

Public Class XlsBreakdownImporter
    ''' <summary>
    ''' Always returns a one-element array holding an empty name.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next
        ReDim sSheetNames(0)
        sSheetNames(0) = "工事数量総括表"

    End Sub

    ''' <summary>
    ''' The array must already be large enough for rows 0 and 1 of these report columns.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next
        sDocumentNames(0, genumReport.eUtiwake) = "工事数量総括表"
        sDocumentNames(0, genumReport.eDaika1) = "単価表"
        sDocumentNames(1, genumReport.eDaika1) = "施工第,号表"
    End Sub

    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next
        ModuleXls.gclsDbWork.AddNew("PdfStreamHead")
        ModuleXls.gclsDbWork.AddData("ReportId", genumReport.eDaika1)
        ModuleXls.gclsDbWork.AddData("ReportNo", -1)
        ModuleXls.gclsDbWork.AddData("LineNo", -1)
        ModuleXls.gclsDbWork.AddData("PageNo", -1)
        ModuleXls.gclsDbWork.AddData("Level3", "UserCodeFormat")
        ' Identical to the CSV-side setup record except for the hName format string.
        ModuleXls.gclsDbWork.AddData("hName", "施工 第,号表")
        ModuleXls.gclsDbWork.AddUpdate()

    End Function

    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next
        ' Any other sheet name leaves the result at 0 and writes nothing.
        If sSheetName = "工事数量総括表" Then
            '専用単価表
            XlsToMdb = XlsToMdbUtiwake(xlsBook, "内訳表を読込中...", "3/4", 10, 90)
        End If

        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If
    End Function

    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, _
                            ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next
        Dim sColData(40) As String
        Dim lRow As Integer
        Dim lRowMax As Integer
        Dim xlsSheet As XLSheet
        Dim eColno As genumCol
        Dim iLvlMax As Integer
        Dim lLastLevel As Integer

        Call gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        ' The sheet is fetched by its fixed name, whatever sSheetName held.
        xlsSheet = xlsBook.Sheets("工事数量総括表")
        With xlsSheet
            lRowMax = .Rows.Count
            '一番下にL4列がある場合（５行目～）はデータ行が３以上だが、なくしてしまう場合があるため、その場合は０に戻す
            iLvlMax = 0
            For lRow = 1 To lRowMax - 1
                If Len(Trim(ThatsNull(.Item(lRow, 2).Value))) = 0 Then
                    Dim sLvl As String
                    sLvl = ThatsNull(.Item(lRow, 0).Value)
                    Dim iLvl As Integer
                    For iLvl = 11 To 1 Step -1
                        If Left(sLvl, iLvl) = Space(iLvl) Then
                            If iLvlMax < iLvl Then
                                iLvlMax = iLvl
                            End If
                        End If
                    Next iLvl
                End If
            Next lRow
            If iLvlMax < 7 Then
                iLvlMax = 7
            End If

            Dim lIntLevel As Integer
            Dim asData() As String
            Dim i As Integer
            Dim lPage As Integer
            Dim lLineNo As Integer
            '≪本工事費≫の次の行から読込を再開する場合
            Dim bResumeData As Boolean
            'データ行の場合
            Dim bData As Boolean
            '本文の先頭行の場合
            Dim bFirstLine As Boolean

            ' Reading starts at row 3, and lLineNo counts processed rows across all pages without
            ' resetting per page.
            lPage = 1
            lLineNo = 1
            lRow = 3 'データ行の初期行位置
            bData = True    '(データ行のデフォルトTrue)
            bFirstLine = True
            Dim lRelativeNo As Integer = 1 '相対
            Do While lRow < lRowMax
                ' After the direct-cost total row, reading stays off until a ≪本工事費≫ row. That row
                ' is skipped too, and bResumeData turns reading back on from the next row.
                If InStr(ThatsNull(.Item(lRow, 0).Value), " 直接工事費計") > 0 Then
                    bData = False    'データ行のデフォルトFalse
                Else
                    If InStr(ThatsNull(.Item(lRow, 0).Value), "≪本工事費≫") > 0 Then
                        bResumeData = True
                        bData = False    'データ行のデフォルトFalse
                    End If
                End If


                If bData = True Then
                    ' Cleared for each row so values never carry over; slots 18, 19 and 27–34
                    ' default to "0".
                    Array.Clear(sColData, 0, sColData.Length)
                    sColData(18) = "0"  '数量
                    sColData(19) = "0"  '単位
                    sColData(27) = "0"  '労務費/数量
                    sColData(28) = "0"  '機械経費/数量
                    sColData(29) = "0"  '運搬費/数量
                    sColData(30) = "0"  '材料費/数量
                    sColData(31) = "0"  '機械損料/数量
                    sColData(32) = "0"  '損料/数量
                    sColData(33) = "0"  '相対
                    sColData(34) = "0"  '区分

                    lIntLevel = 0   '工事区分
                    Erase asData
                    '単価コードのSplit
                    asData = Split(ThatsNull(.Item(lRow, 0).Value), vbLf)
                    ReDim Preserve asData(0 To 3)

                    If InStr(asData(3), "ﾚﾍﾞﾙ") > 0 Then
                        ' The level is the single character one position after the ﾚﾍﾞﾙ marker.
                        ' For "ﾚﾍﾞﾙ 2" the marker starts at 1 and is 4 characters long, so Mid
                        ' reads position 6 and gives 2. Rows without the marker keep level 0 and
                        ' are not stored.
                        lIntLevel = CInt(ThatsNullNum(Mid(asData(3), InStr(asData(3), "ﾚﾍﾞﾙ") + Len("ﾚﾍﾞﾙ") + 1, 1)))
                    End If
                    Select Case lIntLevel
                        Case 1
                            '大項目
                            sColData(21) = Trim(asData(0) & asData(1))

                        Case 2
                            '中項目
                            sColData(22) = Trim(asData(0) & asData(1))

                        Case 3
                            '細別
                            sColData(23) = Trim(asData(0) & asData(1))
                        ' A level-4 row puts part 0 in slot 24 and joins the next two trimmed
                        ' parts with CRLF into slot 25. It also gets the running relative number
                        ' and 区分 6.
                        Case 4
                            '工種
                            sColData(24) = Trim(asData(0))
                            asData(1) = Trim(asData(1))
                            asData(2) = Trim(asData(2))
                            If Len(asData(1)) + Len(asData(2)) > 0 Then
                                '種別
                                sColData(25) = asData(1) & vbCrLf & asData(2)
                            Else
                                sColData(25) = ""
                            End If

                            sColData(33) = lRelativeNo
                            sColData(34) = 6
                            lRelativeNo = lRelativeNo + 1
                    End Select

                    '３列目
                    sColData(26) = Trim(.Item(lRow, 2).Text)
                    '数量
                    sColData(27) = ThatsNullNum(.Item(lRow, 1).Text)
                    '名称
                    sColData(35) = Trim(.Item(lRow, 3).Text)
                    'データ表示
                    If 1 <= lIntLevel AndAlso lIntLevel <= 4 Then
                        lLastLevel = lIntLevel
                        ' Finds the first non-empty slot among 20–24. If all are empty the loop
                        ' ends with i = 5 and the row is not written, so an item with a blank name
                        ' is dropped.
                        For i = 0 To 4
                            If Len(sColData(20 + i)) <> 0 Then
                                Exit For
                            End If
                        Next
                        If i <= 4 Then
                            gclsDbWork.AddNew("PdfStreamHead")
                            gclsDbWork.AddData("ReportId", genumReport.eUtiwake)
                            gclsDbWork.AddData("ReportNo", 1)
                            gclsDbWork.AddData("LineNo", lLineNo)
                            gclsDbWork.AddData("PageNo", lPage)
                            ' Each column from eMusi to 39 is written under its gsColName field
                            ' name. The unit column is written as is; the others are trimmed and
                            ' passed through DeleteDoubleSpace.
                            For eColno = genumCol.eMusi To 39
                                If eColno = genumCol.eUnit Then
                                    gclsDbWork.AddData(gsColName(eColno), sColData(eColno))
                                Else
                                    gclsDbWork.AddData(gsColName(eColno), DeleteDoubleSpace(Trim(sColData(eColno))))
                                End If
                            Next eColno
                            ' Only the first written body record gets the head-top delimiter.
                            If bFirstLine = True Then
                                gclsDbWork.AddData("BodyDelimiter", glBODYDELIMITER_HEADTOP)
                                bFirstLine = False
                            End If
                            gclsDbWork.AddUpdate()
                        End If
                    End If
                End If
                lLineNo = lLineNo + 1
                lRow = lRow + 1
                '13行毎に改ページとみなし、３行足す
                If lRow Mod 13 = 0 Then  '１３行
                    lPage = lPage + 1
                    lRow = lRow + 3
                    ' A page break that follows a level-4 item moves the relative number one extra
                    ' step.
                    If lLastLevel = 4 Then
                        lRelativeNo = lRelativeNo + 1
                    End If
                    ' Scales the row position into the lMsgStart–lMsgEnd range; with lRow 16 of
                    ' 160 rows and a range of 10–90, Int(0.1 × 80) + 10 gives 18.
                    Call gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowMax * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If
                If bResumeData Then
                    bData = True
                    bResumeData = False
                End If
            Loop

        End With

        xlsSheet = Nothing

        ' Returns the pending error number, then shows it and clears it.
        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then
            Call ShowError()
            Err.Clear()
        End If

    End Function
End Class
