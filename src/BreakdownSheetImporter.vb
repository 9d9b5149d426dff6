' Reads the worksheet named 内訳書 from a C1Excel workbook and writes one PdfStreamHead record for
' each recognised item row, plus one fixed heading record for the 代価表 report. GetSheetNames
' supplies the only sheet name that XlsToMdb accepts, and XlsToMdb forwards that sheet to the
' private row parser. The parser finds the header row and assigns each following row a level from
' 0 to 4 by its leading prefix. It fills a 41-slot string buffer and passes it to the shared
' gclsDbWork writer through AddNew, AddData and AddUpdate, reporting progress through gclsXls. On
' Error Resume Next suppresses errors, and ShowError reports any that remain at the end.
Imports C1.C1Excel

Public Class BreakdownSheetImporter

    ''' <summary>
    ''' Always returns a one-element array holding an empty string; ReDim discards whatever array
    ''' the caller passed in.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    ''' <summary>
    ''' This name must match both the literal that XlsToMdb checks and the sheet that
    ''' XlsToMdbUtiwake fetches.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next
        ReDim sSheetNames(0)
        sSheetNames(0) = "内訳書"
    End Sub

    ''' <summary>
    ''' Fills the caller's array in place without resizing it, so the caller must allocate at least
    ''' two rows and enough columns for the genumReport indexes used here; an out-of-range write is
    ''' swallowed and the remaining assignments still run.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next
        sDocumentNames(0, genumReport.eUtiwake) = "内訳表"

        sDocumentNames(0, genumReport.eDaika1) = "代価表"
        sDocumentNames(1, genumReport.eDaika1) = "第,号代価表"
    End Sub

    ''' <summary>
    ''' Adds one placeholder heading record for the 代価表 report with ReportNo, LineNo and PageNo set
    ''' to -1, using the same 第,号代価表 text that GetDocumentNames supplies; the return value is never
    ''' assigned, so it returns 0.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next

        '代価の開始の見出し
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", genumReport.eDaika1) '明細書用
        gclsDbWork.AddData("ReportNo", -1)
        gclsDbWork.AddData("LineNo", -1)
        gclsDbWork.AddData("PageNo", -1)
        gclsDbWork.AddData("Level3", "UserCodeFormat")
        gclsDbWork.AddData("hName", "第,号代価表") '明細書用
        gclsDbWork.AddUpdate()

    End Function

    ''' <summary>
    ''' Only the 内訳書 sheet is imported; for any other name nothing is read and the result stays 0.
    ''' Progress starts at 10 and the parser advances it towards 90.
    ''' </summary>
    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next
        If sSheetName = "内訳書" Then
            gclsXls.ProgressSub("内訳表を読込中...", "3/4", 10)
            XlsToMdb = XlsToMdbUtiwake(xlsBook, "内訳表を読込中...", "3/4", 10, 90)
        End If

        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Function

    ''' <summary>
    ''' Walks the rows of 内訳書 once and writes rows of level 0 to 4; returns Err.Number, so 0 means
    ''' no error was raised. lMsgStart and lMsgEnd bound the progress value.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim xlsSheet As XLSheet
        Dim lRowMax As Integer
        Dim lRowCur As Integer
        ' Indexed by genumCol values: slots 20 to 24 hold the name for levels 0 to 4, 25 the spec,
        ' 26 the unit, 27 the quantity, 33 the detail counter and 34 the row kind.
        Dim sData(40) As String
        Dim col As genumCol

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets.Item("内訳書")

        With xlsSheet
            Dim lPageNo As Integer
            Dim lLineNo As Integer
            Dim lRow As Integer
            Dim lLevel As Integer
            Dim lDetailNo As Integer
            Dim sItem As String
            Dim bHeadTop As Boolean

            lRowMax = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            lRowCur = 0
            '改行コードを除去するエクセルのバグに対応 ###2010.08.19###
            Do While lRowCur < lRowMax - 1
                If .Item(lRowCur, 1).Text = "工事区分・工種・種別" Then
                    lRowCur = lRowCur + 1
                    Exit Do
                End If
                lRowCur = lRowCur + 1
            Loop
            Do While lRowCur < lRowMax - 1
                '行設定の初期化
                Array.Clear(sData, 0, sData.Length)
                sData(18) = "0" : sData(19) = "0"
                sData(27) = "0" : sData(28) = "0" : sData(29) = "0" : sData(30) = "0"
                sData(31) = "0" : sData(32) = "0" : sData(33) = "0" : sData(34) = "0"

                '項目建 '設計書マスタに対応するためのチェック
                sItem = Replace(Replace(ThatsNull(.Item(lRowCur, 1).Text), vbLf, ""), vbCr, "")
                ' A row containing ・・・間接工事費 starts a block that is skipped up to the next row
                ' whose column-1 text begins with 【. That row starts a new page and is flagged as
                ' the top of the page. If no such row exists, the For loop leaves lRow at lRowMax
                ' and the whole import stops.
                If InStr(.Item(lRowCur, 1).Text, "・・・間接工事費") > 0 Then
                    For lRow = lRowCur + 1 To lRowMax - 1
                        sItem = ThatsNull(.Item(lRow, 1).Text)
                        '1がいつなくなるか未確認   ###2010.09.05###
                        If sItem.Length > 0 AndAlso sItem.Substring(0, 1) = "【" Then
                            lPageNo = lPageNo + 1
                            bHeadTop = True
                            lRowCur = lRow
                            Exit For
                        End If
                    Next
                    If lRow > lRowMax - 1 Then
                        Exit Do
                    End If
                End If
                ' Eight full-width spaces give level 4, and the prefixes ending in ③, ② and ① give
                ' levels 3, 2 and 1. A row starting with ・・・・直接 gives level 0, and any other row
                ' gets -1 and is not written.
                If Left(sItem, Len("　　　　　　　　")) = "　　　　　　　　" Then
                    sData(24) = Trim(sItem)
                    lLevel = 4
                Else
                    If Left(sItem, Len("　　　　　　③")) = "　　　　　　③" Then
                        sData(23) = Trim(sItem)
                        lLevel = 3
                    Else
                        If Left(sItem, Len("　　　　　②")) = "　　　　　②" Then
                            sData(22) = Trim(sItem)
                            lLevel = 2
                        Else
                            If Left(sItem, Len("　　　　①")) = "　　　　①" Then
                                sData(21) = Trim(sItem)
                                lLevel = 1
                            Else
                                If Left(sItem, Len("・・・・直接")) = "・・・・直接" Then
                                    sData(20) = Trim(sItem)
                                    lLevel = 0
                                Else
                                    lLevel = -1
                                End If
                            End If
                        End If
                    End If
                End If

                If lLevel >= 0 Then
                    ' Level 4 rows are detail lines: spec comes from column 2, unit from column 4
                    ' and quantity from column 3, and each gets the next running detail number.
                    ' Higher levels are summary lines fixed at unit 式 and quantity 1.
                    If lLevel >= 4 Then
                        sData(25) = Replace(Replace(ThatsNull(.Item(lRowCur, 2).Text), vbLf, ""), vbCr, "")
                        sData(26) = ThatsNull(.Item(lRowCur, 4).Text)
                        '予p191/15
                        '数量
                        sData(27) = ThatsNullNum(.Item(lRowCur, 3).Text)
                        lDetailNo = lDetailNo + 1
                        sData(33) = lDetailNo
                        sData(34) = 6  '予p191/14   明細金抜き設計書 項目行    ###2012.03.13### 
                    Else
                        '単位
                        '数量
                        sData(26) = "式"
                        sData(27) = "1"
                    End If

                    If lLevel >= 0 And lLevel <= 4 Then
                        'DB書込み
                        If bHeadTop Then sData(19) = "1"
                        bHeadTop = False

                        gclsDbWork.AddNew("PdfStreamHead")
                        gclsDbWork.AddData("ReportId", genumReport.eUtiwake)
                        gclsDbWork.AddData("ReportNo", 1)
                        gclsDbWork.AddData("LineNo", lLineNo)
                        gclsDbWork.AddData("PageNo", lPageNo)

                        ' Each slot from genumCol.eMusi to 39 is written under the column name
                        ' from gsColName; the unit slot is passed as is, and the others are
                        ' trimmed and passed through DeleteDoubleSpace.
                        For col = genumCol.eMusi To 39
                            If col = genumCol.eUnit Then
                                gclsDbWork.AddData(gsColName(col), sData(col))
                            Else
                                gclsDbWork.AddData(gsColName(col), DeleteDoubleSpace(Trim(sData(col))))
                            End If
                        Next

                        gclsDbWork.AddUpdate()
                    End If

                    ' LineNo advances only for rows of level 0 to 4, so written records are
                    ' numbered consecutively.
                    lLineNo = lLineNo + 1
                End If

                lRowCur = lRowCur + 1
                ' Refreshes progress on every tenth row; for example, with lRowMax 200 and lRowCur
                ' 99, the value is Int(99 / 200 * 80) + 10 = 49.
                If ((lRowCur + 1) Mod 10) = 0 Then
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRowCur / lRowMax * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If
            Loop
        End With

        xlsSheet = Nothing
        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Function

End Class
