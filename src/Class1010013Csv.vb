' Imports a breakdown quantity summary (the 工事数量総括表 document) from a Shift_JIS CSV export into the
' shared work database, using ModuleXls.gclsDbWork and SaveDBLineData. CsvToMdbInitType adds one
' PdfStreamHead setup record for the eDaika1 report. CsvToMdb drives CsvToMdbUtiwake, which walks
' the file with a flag that turns on after the section header row and off at the direct-cost or
' end-of-output rows. Inside that section each item is recognised by its indentation and may
' consume the rows that follow it, filling a 41-slot column array that is saved once per item.
' Errors are absorbed with On Error Resume Next and reported through ShowError.
Option Strict Off
Option Explicit On

Imports C1.C1Excel
Imports VB = Microsoft.VisualBasic

Public Class Class1010013Csv
    ''' <summary>
    ''' Fills only row 0 of the eUtiwake column, so the caller must pass an array already large
    ''' enough for that index; an out-of-range access is swallowed by On Error Resume Next.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        On Error Resume Next

        sDocumentNames(0, genumReport.eUtiwake) = "工事数量総括表"

    End Sub

    ''' <summary>
    ''' The record for eDaika1 has ReportNo, LineNo and PageNo all set to -1, with a
    ''' "UserCodeFormat" marker in Level3 and a comma-split name format in hName. No result is
    ''' assigned, so the function returns 0.
    ''' </summary>
    Public Function CsvToMdbInitType() As Integer

        On Error Resume Next

        ModuleXls.gclsDbWork.AddNew("PdfStreamHead")
        ModuleXls.gclsDbWork.AddData("ReportId", genumReport.eDaika1)
        ModuleXls.gclsDbWork.AddData("ReportNo", -1)
        ModuleXls.gclsDbWork.AddData("LineNo", -1)
        ModuleXls.gclsDbWork.AddData("PageNo", -1)
        ModuleXls.gclsDbWork.AddData("Level3", "UserCodeFormat")
        ModuleXls.gclsDbWork.AddData("hName", "第,号代価表")
        ModuleXls.gclsDbWork.AddUpdate()

    End Function

    Public Function CsvToMdb(ByVal sFileName As String) As Integer

        On Error Resume Next

        ' Progress starts at 10 with the label "3/4". The helper returns its final Err.Number, so
        ' 0 means no error was left pending.
        CsvToMdb = CsvToMdbUtiwake(sFileName, "内訳表を読込中...", "3/4", 10, 90)

        If Err.Number <> 0 Then
            Call ShowError()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' sColData uses fixed slots: 21–24 hold the level-1 to level-4 names, 25 the second field of a
    ''' level-4 row, and 26–28 values from an item's third row. Slot 33 holds a running item number,
    ''' 34 the 区分 value 6, and 35 the seventh field of every row the item consumes, joined together.
    ''' </summary>
    Private Function CsvToMdbUtiwake(ByVal sFileName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, _
                            ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        Dim sColData(40) As String

        Dim lRowCnt As Integer
        Dim lIntLevel As Integer

        Dim lNyuryokuCnt As Integer

        ' Starts at 1 and grows only when a level-4 item is read, so it numbers detail items
        ' alone.
        lNyuryokuCnt = 1

        Call gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        Dim bUtiwake As Boolean

        ' CSV読込クラス
        ' ※読込文字コードの指定
        ' ※Microsoft.VisualBasic.FileIO名前空間を使用するには
        '   VS2005（.NET Framework 2.0）以降が必要
        Using oReader As New Microsoft.VisualBasic.FileIO.TextFieldParser( _
            sFileName, _
            System.Text.Encoding.GetEncoding("Shift_JIS"))

            ' 区切り文字はコンマ
            oReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            oReader.SetDelimiters(",")

            ' フィールドが引用符で囲まれている場合、
            ' 空白は削除された
            ' 内訳のレベル３が"空白"のレコードがあるので削除できない
            oReader.TrimWhiteSpace = False

            ' Counts outer loop iterations, not physical CSV lines: rows consumed inside a level
            ' case do not advance it, so each saved item gets one line number.
            lRowCnt = 1

            bUtiwake = False

            ' フィールドを読み込む（ReadFields）のにかかわらず、
            ' 最終行（次の行はデータ）まで繰り返す（EndOfData）
            Do While Not oReader.EndOfData

                ' 1行読み込み
                Dim curLines() As String = oReader.ReadFields()
                ' 最低の項目数（今回は7）を確保する
                ReDim Preserve curLines(0 To 6)

                ' "***..." の行で終了後切り替え
                ' ここではラベル文字列を切り替える
                ' 行の始めが"***..."の行で終了
                Select Case curLines(0)
                    ' Rows whose first field is exactly one of these three labels only toggle
                    ' bUtiwake and are never stored. Items are read only between the section
                    ' header row and the next 直接工事費 or end-of-output row.
                    Case "*******************************ＣＳＶ出力正常終了*******************************"
                        bUtiwake = False
                    Case "直接工事費" '工事区分が無い場合
                        bUtiwake = False
                    Case "工事区分・工種・種別・細別"
                        bUtiwake = True

                    Case Else
                        If bUtiwake Then
                            ' Blank first fields are skipped. curLines has been padded or cut to
                            ' exactly seven fields, so indexes 0 to 6 are always addressable and
                            ' any extra fields are dropped.
                            If curLines(0).Length > 0 Then

                                ' Reset for each item so no value carries over from the previous
                                ' one; slots 18, 19 and 27–34 default to "0" and the rest stay
                                ' Nothing.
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

                                ' The level is the count of leading white-space characters plus
                                ' one, because TrimWhiteSpace is off and indentation survives
                                ' parsing. For example, "  舗装工" with two leading spaces gives
                                ' level 3. Four or more leading spaces give a level above 4, which
                                ' matches no case and is not saved.
                                lIntLevel = curLines(0).Length - curLines(0).TrimStart.Length + 1
                                Select Case lIntLevel
                                    ' Levels 1–3 each take two following rows, whose only use is
                                    ' their seventh field appended to slot 35. The EndOfData
                                    ' checks stop early at end of file, and the partial item is
                                    ' still saved.
                                    Case 1
                                        '大項目
                                        sColData(21) = VB.Trim(curLines(0))

                                        '工種
                                        '明細項目までに"項目"が無い場合があるため、存否確認
                                        If Not oReader.EndOfData Then
                                            ' Reading here advances the parser, so the outer loop
                                            ' resumes after these rows and never tests them as
                                            ' items themselves.
                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)
                                            sColData(35) &= VB.Trim(curLines(6))
                                        End If

                                        '種別
                                        '細別は１行しかないため、すでに読み込んだ情報をSetする
                                        If Not oReader.EndOfData Then

                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)
                                            sColData(35) &= VB.Trim(curLines(6))

                                        End If

                                    Case 2
                                        '中項目
                                        '工種
                                        sColData(22) = VB.Trim(curLines(0))

                                        '種別
                                        If Not oReader.EndOfData Then
                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)
                                            sColData(35) &= VB.Trim(curLines(6))
                                        End If

                                        If Not oReader.EndOfData Then
                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)
                                            sColData(35) &= VB.Trim(curLines(6))
                                        End If

                                    Case 3
                                        '種別
                                        sColData(23) = VB.Trim(curLines(0))

                                        If Not oReader.EndOfData Then
                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)
                                            sColData(35) &= VB.Trim(curLines(6))
                                        End If

                                        If Not oReader.EndOfData Then
                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)
                                            sColData(35) &= VB.Trim(curLines(6))
                                        End If

                                    ' A level-4 item spans three rows. Its own row supplies fields
                                    ' 0 and 1, and the second row extends the slot-24 name after a
                                    ' space. The third row puts field 2 in slot 26, field 4 in
                                    ' slot 27 and field 3 in slot 28, replacing the "0" defaults
                                    ' of 27 and 28.
                                    Case 4
                                        '細別
                                        sColData(24) = VB.Trim(curLines(0))
                                        sColData(25) = VB.Trim(curLines(1))
                                        sColData(35) &= VB.Trim(curLines(6))

                                        '細別無しch_1_1 → 大項目
                                        If Not oReader.EndOfData Then
                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)
                                            ' Trimming after the join means an empty continuation
                                            ' leaves only the first name, with no trailing space.
                                            sColData(24) = VB.Trim(sColData(24) & " " & curLines(0))
                                            sColData(35) &= VB.Trim(curLines(6))
                                        End If

                                        '名称サマリー
                                        If Not oReader.EndOfData Then
                                            curLines = oReader.ReadFields()
                                            ' 最低の項目数（今回は7）を確保する
                                            ReDim Preserve curLines(0 To 6)

                                            sColData(26) = VB.Trim(curLines(2))
                                            sColData(27) = VB.Trim(curLines(4))
                                            sColData(28) = VB.Trim(curLines(3))

                                            sColData(35) &= VB.Trim(curLines(6))

                                        End If
                                        ' Integers go into the string array through Option Strict
                                        ' Off conversion; for example, the third detail item read
                                        ' gets "3".
                                        sColData(33) = lNyuryokuCnt
                                        sColData(34) = 6

                                        lNyuryokuCnt = lNyuryokuCnt + 1

                                End Select

                                'データ表示
                                If lIntLevel >= 1 And lIntLevel <= 4 Then
                                    ' Saved as report eUtiwake, with report number 1, page 1 and
                                    ' the iteration count as the line number.
                                    SaveDBLineData(genumReport.eUtiwake, 1, lRowCnt, 1, sColData)
                                End If

                            End If

                        End If

                End Select

                lRowCnt = lRowCnt + 1

            Loop

        End Using

        ' The result is whatever error number is pending after the loop. Because of On Error
        ' Resume Next, a failing row does not stop the rows after it from being processed.
        CsvToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then
            Call ShowError()
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function
End Class
