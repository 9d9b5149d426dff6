''' <summary>
''' Imports the 本工事費表 worksheet into PdfStreamHead records through the same gclsDbWork writer and
''' gclsXls progress display as the other importers. It finds each row's level from leading
''' half-width space indentation rather than fixed prefixes. XlsToMdb forwards only that sheet name
''' to the private parser, and XlsToMdbInitType adds no heading record. Parsing starts at row 2 and
''' writes rows until a column-2 cell contains 直接工事費計, after which rows are scanned but not written.
''' The first record written carries the head-top body delimiter.
''' </summary>
Public Class MainCostSheetImporter

    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next
        ReDim sSheetNames(0)
        sSheetNames(0) = "本工事費表"
    End Sub

    ''' <summary>
    ''' Sets only the eUtiwake entry; no 代価表 names are supplied, and XlsToMdbInitType writes no
    ''' heading record either.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next
        sDocumentNames(0, genumReport.eUtiwake) = "本工事費表"
    End Sub

    ''' <summary>
    ''' Adds no heading record for this sheet and returns 0.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next
    End Function

    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next
        ' No progress message is shown before the call; the parser's first ProgressSub call sets
        ' it to 10.
        If sSheetName = "本工事費表" Then
            XlsToMdb = XlsToMdbUtiwake(xlsBook, "内訳表を読込中...", "3/4", 10, 90)
        End If

        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If
    End Function

    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim lRowMax As Integer
        Dim lRowCur As Integer
        Dim sData(40) As String
        Dim col As genumCol

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        '## 2016.09.16 MOD 大元より展開修正
        xlsSheet = xlsBook.Sheets.Item("本工事費表")

        With xlsSheet
            Dim lPageNo As Integer
            Dim lLineNo As Integer
            Dim lLevel As Integer
            Dim sItem As String
            Dim bFirst As Boolean
            Dim bUse As Boolean
            Dim bReuse As Boolean
            Dim lIndex As Integer

            lRowMax = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            ' Rows 0 and 1 are skipped without searching for a heading; bUse stays True until the
            ' stop marker, and bFirst marks the first record to be written.
            lRowCur = 2
            bFirst = True
            bUse = True

            Do While lRowCur < lRowMax
                '検索を開始する値を限定する
                If InStr(ThatsNull(.Item(lRowCur, 2).Value), "直接工事費計") > 0 Then
                    bUse = False
                End If
                If bUse = True Then
                    '行設定の初期化
                    Array.Clear(sData, 0, sData.Length)
                    sData(18) = "0" : sData(19) = "0"
                    sData(27) = "0" : sData(28) = "0" : sData(29) = "0" : sData(30) = "0"
                    sData(31) = "0" : sData(32) = "0" : sData(33) = "0" : sData(34) = "0"

                    lLevel = -1
                    sItem = ThatsNull(.Item(lRowCur, 2).Value)
                    '項目
                    If sItem.StartsWith("        ") Then
                        lLevel = 4  '"名称なので４つインデント"
                    ElseIf sItem.StartsWith("      ") Then
                        lLevel = 3  '"種別なので３つインデント"
                    ElseIf sItem.StartsWith("    ") Then
                        lLevel = 2  '"工種なので２つインデント"
                    ElseIf sItem.StartsWith("  ") Then
                        lLevel = 1  '"工事なので１つインデント"
                    Else
                        lLevel = 0  '"費目"
                    End If
                    Select Case lLevel
                        Case 0
                            sData(20) = Trim(sItem)
                        Case 1
                            sData(21) = Trim(sItem)
                        Case 2
                            sData(22) = Trim(sItem)
                        Case 3
                            sData(23) = Trim(sItem)
                        Case 4
                            sData(24) = Trim(sItem)
                        Case Else
                            sData(24) = ""
                    End Select

                    '名称・規格
                    'sData(25)=規格
                    sData(25) = Trim(.Item(lRowCur, 3).Text)
                    '単位
                    sData(26) = Trim(.Item(lRowCur, 5).Text)
                    '数量
                    sData(27) = ThatsNull(.Item(lRowCur, 4).Value).ToString
                    '単価
                    sData(29) = ThatsNull(.Item(lRowCur, 6).Value).ToString

                    '摘要
                    sData(35) = Trim(ThatsNull(.Item(lRowCur, 8).Value))

                    If lLevel >= 0 AndAlso lLevel <= 4 Then

                        ' Finds the first non-empty name slot among slots 20 to 24; if all are
                        ' empty, lIndex ends at 5 and the row is skipped, so rows that are blank
                        ' or hold only spaces produce no record.
                        For lIndex = 0 To 4
                            If Len(sData(20 + lIndex)) > 0 Then Exit For
                        Next
                        If lIndex <= 4 Then

                            'DB書込み
                            gclsDbWork.AddNew("PdfStreamHead")
                            gclsDbWork.AddData("ReportId", genumReport.eUtiwake)
                            gclsDbWork.AddData("ReportNo", 1)
                            gclsDbWork.AddData("LineNo", lLineNo)
                            gclsDbWork.AddData("PageNo", lPageNo)

                            For col = genumCol.eMusi To 39
                                If col = genumCol.eUnit Then
                                    gclsDbWork.AddData(gsColName(col), sData(col))
                                Else
                                    gclsDbWork.AddData(gsColName(col), DeleteDoubleSpace(Trim(sData(col))))
                                End If
                            Next

                            ' Only the first written record gets glBODYDELIMITER_HEADTOP; it is
                            ' added before AddUpdate so it lands in the same record.
                            If bFirst Then
                                gclsDbWork.AddData("BodyDelimiter", glBODYDELIMITER_HEADTOP)
                                bFirst = False
                            End If
                            gclsDbWork.AddUpdate()
                        End If

                    End If
                End If

                ' LineNo advances for every scanned row, including skipped rows and those after
                ' the stop marker.
                lLineNo = lLineNo + 1
                lRowCur = lRowCur + 1
                ' Tests lRowCur itself, so progress refreshes whenever lRowCur reaches a multiple
                ' of 10; for example, with lRowMax 100 at lRowCur 50, the value is Int(50 / 100 *
                ' 80) + 10 = 50.
                If ((lRowCur) Mod 10) = 0 Then
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowCur / lRowMax * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If
                If bReuse Then
                    bUse = True
                    bReuse = False
                End If
            Loop
        End With

        xlsSheet = Nothing
        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If
    End Function
End Class
