''' <summary>
''' Imports the ESTIMA worksheet of a C1Excel workbook into PdfStreamHead records, with the same
''' name helpers, 代価表 heading record and XlsToMdb dispatch as the 内訳書 importer. The parser first
''' rewrites every cell that contains the literal _x000D_. It then starts after the 費目・工種・施工名称など
''' heading and stops at the first 直接工事費 row. A row's level comes from the rightmost filled column
''' among columns 1 to 4, or is 4 when column 6 holds a name; the name and spec are split at the
''' first line break. Records go through the shared gclsDbWork writer, and progress goes through
''' gclsXls.
''' </summary>
Public Class EstimateSheetImporter2

    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next
        ReDim sSheetNames(0)
        sSheetNames(0) = "ESTIMA"
    End Sub

    ''' <summary>
    ''' Fills the caller's array in place without resizing it, so the caller must allocate at least
    ''' two rows for the eDaika1 entries.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next
        sDocumentNames(0, genumReport.eUtiwake) = "工事費内訳表"

        sDocumentNames(0, genumReport.eDaika1) = "代価表"
        sDocumentNames(1, genumReport.eDaika1) = "第,号代価表"
    End Sub

    ''' <summary>
    ''' Writes the same heading record as the 内訳書 importer; the return value is never assigned, so
    ''' it returns 0.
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

    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next
        ' Only the ESTIMA sheet is read; any other name leaves the result at 0.
        If sSheetName = "ESTIMA" Then
            gclsXls.ProgressSub("工事費内訳表を読込中...", "3/4", 10)
            XlsToMdb = XlsToMdbUtiwake(xlsBook, "工事費内訳表を読込中...", "3/4", 10, 90)
        End If

        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Function

    ''' <summary>
    ''' Returns Err.Number after the parse, so 0 means no error was raised. The marker replacement
    ''' below changes the workbook object the caller passed in.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim xlsSheet As C1.C1Excel.XLSheet
        Dim lRowMax As Integer
        Dim lRowCur As Integer
        Dim sData(40) As String
        Dim col As genumCol

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets.Item("ESTIMA")

        With xlsSheet
            Dim lPageNo As Integer
            Dim lLineNo As Integer
            Dim lRow As Integer
            Dim lCol As Integer
            Dim lLevel As Integer
            Dim lDetailNo As Integer
            Dim sWork1 As String
            Dim sKikaku As String
            Dim sName As String
            Dim lNum As Integer

            lRowMax = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            lRowCur = 0

            '改行コード "_x000D_"を取り除く
            For lRow = 0 To .Rows.Count - 1
                For lCol = 0 To .Columns.Count - 1
                    sWork1 = ThatsNull(.Item(lRow, lCol).Text)
                    ' Every marker is replaced, also one at the start of a cell.
                    If sWork1.IndexOf("_x000D_") > -1 Then
                        .Item(lRow, lCol).Value = Replace(sWork1, "_x000D_", " ")
                    End If
                Next
            Next

            '改行コードを除去するエクセルのバグに対応 ###2010.08.19###

            Do While lRowCur < lRowMax - 1
                If .Item(lRowCur, 0).Text = "費目・工種・施工名称など" Then
                    lRowCur = lRowCur + 1
                    Exit Do
                End If
                lRowCur = lRowCur + 1
            Loop
            Do While lRowCur < lRowMax - 1
                ' The first 直接工事費 cell in column 0 ends the import; rows below it are never read.
                If .Item(lRowCur, 0).Text = "直接工事費" Then
                    Exit Do
                End If

                '行設定の初期化
                Array.Clear(sData, 0, sData.Length)
                sData(18) = "0" : sData(19) = "0"
                sData(27) = "0" : sData(28) = "0" : sData(29) = "0" : sData(30) = "0"
                sData(31) = "0" : sData(32) = "0" : sData(33) = "0" : sData(34) = "0"

                ' Columns 1 to 4 feed slots 20 to 23, and lLevel becomes the index of the
                ' rightmost non-empty column; for example, text in columns 1 and 3 gives level 2,
                ' and a row with none stays at -1.
                lLevel = -1
                For lCol = 0 To 3
                    '費目
                    '工種
                    '種別
                    '細目
                    sData(20 + lCol) = ThatsNull(.Item(lRowCur, lCol + 1).Text)
                    If sData(20 + lCol).Length > 0 Then
                        lLevel = lCol
                    End If
                Next
                'Ａ、Ｂが空欄
                If ThatsNull(.Item(lRowCur, 5).Text).Length > 0 Then
                    lLevel = -1
                End If

                '名称・規格
                '本文B 例 00_x000D オフィスチェア（固定脚４本脚）_x000D_天然木_x000D_背郡付き
                sName = ThatsNull(.Item(lRowCur, 6).Text)
                sWork1 = ""
                sKikaku = ""
                '### 2015.01.19 エクセルファイルに直接つながっているxlr.xlmは、内部にCrLfが含まれているため、除去必要
                If sName.Length > 0 Then
                    lLevel = 4
                    'セルが結合されている場合、取得結果が異なるため統一を図る
                    sName = Replace(Replace(sName, vbCr, vbLf), vbCrLf, vbLf)
                    lNum = sName.IndexOf(vbLf)
                    ' Text before the first break is the name, and the rest, with later breaks
                    ' turned into spaces, is the spec; for example, 椅子 LF 木製 LF 背付 gives the name
                    ' 椅子 and the spec "木製 背付". A break at position 0 is not split, so the whole
                    ' text becomes the name.
                    If lNum > 0 Then
                        sWork1 = sName.Substring(0, lNum)
                        sKikaku = sName.Substring(lNum + 1, sName.Length - (lNum + 1))
                        sKikaku = Replace(sKikaku, vbLf, " ")
                    Else
                        sWork1 = sName
                        sKikaku = ""
                    End If
                    sData(24) = sWork1          '名称
                    sData(25) = sKikaku        '規格
                End If

                'レベルの小さいレコードは規格の後につくBreak
                If lLevel < 4 Then
                    If Len(sData(25)) > 0 Then
                        sData(20 + lLevel) = sData(20 + lLevel) & " " & Replace(sData(25), vbCrLf, " ")
                        sData(25) = ""
                    End If
                End If

                ' Summary rows are fixed at unit 式 and quantity 1; detail rows read the unit from
                ' column 8 and the quantity from column 7.
                If lLevel < 4 Then
                    '単位
                    '数量
                    sData(26) = "式"
                    sData(27) = "1"
                Else
                    '縮小率対応版 ###2009.01.23###
                    '予p191/14
                    '単位
                    sData(26) = DeleteDoubleSpace(.Item(lRowCur, 8).Text)
                    ' An empty unit becomes a full-width space so the unit is never blank; the
                    ' quantity falls back to "0" when GetNumericString returns text that IsNumeric
                    ' rejects.
                    If Len(sData(26)) = 0 Then
                        sData(26) = "　"
                    End If
                    '数量
                    '予p191/15
                    sData(27) = GetNumericString(.Item(lRowCur, 7).Text)
                    If Not IsNumeric(sData(27)) Then
                        sData(27) = "0"
                    End If

                    ' Counts detail rows across the whole sheet and is never reset.
                    lDetailNo = lDetailNo + 1
                    sData(33) = lDetailNo
                    sData(34) = 6  '予p191/14   明細金抜き設計書 項目行    ###2012.03.13### 
                End If

                ' Rows left at level -1 are not written.
                If lLevel >= 0 AndAlso lLevel <= 4 Then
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

                    gclsDbWork.AddUpdate()
                End If

                ' LineNo advances for every row read, including skipped ones, so written line
                ' numbers can have gaps.
                lLineNo = lLineNo + 1
                lRowCur = lRowCur + 1
                ' Refreshes progress on every 40th row; for example, with lRowMax 400 and lRowCur
                ' 39, the value is Int(39 / 400 * 80) + 10 = 17.
                If ((lRowCur + 1) Mod 40) = 0 Then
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
