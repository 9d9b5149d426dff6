' Imports an Excel workbook or a CSV file into the PdfStreamTj and PdfStreamHead work tables,
' using an importer chosen from a seven-character format id. XlsToMdb and CsvToMdb each reset
' module-level state, clear both tables, and take the id from the format dialog or from the start
' of sDefPath. They then drive a late-bound importer in order: init, name queries, then
' conversion. OpenXlsBooks maps requested sheet names to opened books through nConvertFile, and
' CloseXls disposes those books. SetMdbStreamHeadCheckMultipleBook then deletes the header rows
' named in the string returned by FormCheckMultipleBook, while progress is reported through the
' Progress event.
Imports C1.C1Excel

''' <summary>
''' Every member sets On Error Resume Next, so failures never reach the caller; results must be
''' judged from return values, the Cancel property and the work tables.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsXls_NET.clsXls")> Public Class ClassXls
    'クラス
    '定数
    '変数
    Private mbCancel As Boolean 'キャンセルボタン押下(True/False)

    'プロパティ
    Public Event Progress(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer)

    '!!!注意　以下の定義は現時点では徒な処理だと思います。
    ' 追加するときは充分吟味して追加してください。
    Friend Sub ProgressSub(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer)
        ' Errors raised inside an event handler are skipped here, so a failing subscriber cannot
        ' stop an import; the parameters are ByRef, but calls that pass literals see no change a
        ' handler makes.
        On Error Resume Next 'エラーを無視して次の行へ
        RaiseEvent Progress(sProc, sMsg, lPer)
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Public ReadOnly Property Cancel() As Boolean
        Get
            On Error Resume Next 'エラーを無視して次の行へ
            ' mbCancel is reset to False at the start of XlsToMdb and CsvToMdb, and set to True
            ' when the format dialog is cancelled or no id is found; both functions still return 0
            ' then, so callers need this property to tell a cancel from success.
            Cancel = mbCancel
            If Err.Number <> 0 Then Err.Clear()
        End Get
    End Property

    Public Property StaffMode() As Boolean
        Get
            On Error Resume Next 'エラーを無視して次の行へ
            ' Backed by gbStaffMode, which is not a field of this class, so the value outlives
            ' this instance.
            StaffMode = gbStaffMode
            If Err.Number <> 0 Then Err.Clear()
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next 'エラーを無視して次の行へ
            gbStaffMode = Value
            If Err.Number <> 0 Then Err.Clear()
        End Set
    End Property

    Public Property MLAppPath() As String
        Get
            On Error Resume Next 'エラーを無視して次の行へ
            ' Stored in gsMLAppPath outside the instance, like StaffMode.
            MLAppPath = gsMLAppPath
            If Err.Number <> 0 Then Err.Clear()
        End Get
        Set(ByVal Value As String)
            On Error Resume Next 'エラーを無視して次の行へ
            gsMLAppPath = Value
            If Err.Number <> 0 Then Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 on success or cancel, and glUNDEFINEERRNO for an unknown format id. sFileFullName
    ''' names one workbook; sibling books are located from its folder, base name and extension in
    ''' OpenXlsBooks.
    ''' </summary>
    Public Function XlsToMdb(ByVal sFileFullName As String, ByVal sDbWorkPath As String, ByVal sDefPath As String, ByVal lFlg As Integer, ByVal frmParent As System.Windows.Forms.Form) As Integer
        On Error Resume Next 'エラーを無視して次の行へ
        'ワークテーブルを作成する

        Dim sDefId As String '書式ファイルＩＤ
        Dim lRes As Integer 'リターン値
        Dim o As Object 'オブジェクト
        Dim sFileNames(), sSheetNames() As String '対象ファイル英名
        Dim sDocumentName(,) As String '対応表紙名(0:日、1:場合分け子番号)
        Dim xlsBook() As C1XLBook = Nothing 'エクセルブック
        Dim nConvertFile() As Short '処理対象ブック(エクセルブック番号<-nConvertFile(シート番号))
        Dim lIdx As Integer 'インデックス

        lRes = 0 'とりあずエラーなし
        mbCancel = False 'キャンセル解除
        ' Only bit 0 of lFlg is read: lFlg=3 gives 3 And 1 = 1, so True; lFlg=2 gives 0, so False.
        gbDebugMultiBookAutoSelect = ((lFlg And 1) > 0)
        gsXlsFileNameOriginal = sFileFullName
        gclsDbWork.ConnectionPath = sDbWorkPath '書式ワーク用Ｄｂパスセット
        gfrmParent = frmParent
        gsAppPath = My.Application.Info.DirectoryPath '自身のパス
        ' Ensures a trailing separator, e.g. "C:\App" becomes "C:\App\", so a file name can be
        ' appended directly.
        Select Case Right(gsAppPath, 1)
            Case "\", "/"
            Case Else
                gsAppPath = gsAppPath & "\"
        End Select
        'プログラムに必要なデータの初期化
        Call InitDefList() '書式ファイルリスト初期化
        Call InitColName() '表ヘッダー列名初期化

        If sDefPath = "" Then 'パスが指定されていない場合
            Using frmDefOpen As FormDefOpen = New FormDefOpen
                'ファイル選択ダイアログを出す
                frmDefOpen.ShowDialog(frmParent) '書式ファイルチョイスダイアログ表示
                mbCancel = frmDefOpen.Cancel 'キャンセルが押されていたら
                sDefId = frmDefOpen.DefId '選択された書式Ｉｄ取得
                frmDefOpen.Close()
                frmDefOpen.Dispose()
            End Using
            If mbCancel = True Then Return lRes
        Else 'パスが指定されている場合
            ' The id is the first seven characters of sDefPath. If sDefPath is shorter, Substring
            ' raises, the error is skipped and sDefId stays Nothing, which VB compares equal to
            ' "", so the message below is shown.
            sDefId = sDefPath.Substring(0, 7) '書式名抽出
            If sDefId = "" Then 'それでもNothingだったら
                MsgBox("書式ファイルが存在しません")
                mbCancel = True 'キャンセルにする
                Return lRes
            End If
        End If
        'エクセル変換の準備
        Call ProgressSub("エクセル変換の初期化中...", "1/4", 0)
        'もしワークテーブルの内容が存在する場合は削除する
        gclsDbWork.Execute("DELETE * FROM PdfStreamTj WHERE 1;")
        ' Both work tables are emptied before any import, so the final count check only sees rows
        ' from this run.
        gclsDbWork.Execute("DELETE * FROM PdfStreamHead WHERE 1;")

        'エクセル変換の準備中です・・(仮にパー）
        'ファイル情報初期化
        ReDim sDocumentName(1, 0)
        'ファイル名初期化
        ReDim sFileNames(0)
        ReDim sSheetNames(0)
        ReDim nConvertFile(0)

        '対応表紙名初期化
        Call InitDocumentName(sDocumentName)
        ' This instance is exposed through gclsXls while the importer runs, and cleared again once
        ' conversion is done.
        gclsXls = Me
        ' Each known id creates one importer. Any other id shows the error, sets glUNDEFINEERRNO
        ' and skips conversion, although the tables have already been cleared.
        Select Case sDefId
            Case "9020009"
                o = New XlsBreakdownImporter
            Case "9082191"
                o = New XlsReportImporter
            Case "9170001"
                o = New XlsWorkbookImporter
            Case "9270009"
                o = New EstimateSheetImporter
            Case "9271401"
                o = New ExcelReportImporter
            Case "9271402"
                o = New ExcelReportReader
            Case "9271403"
                o = New WorkbookMdbConverter
            Case "9271404"
                o = New ExcelReportImporter2
            Case "9271405"
                o = New XlsReportImporter2
            Case "9330001"
                o = New XlsImporter
            Case "9400001"
                o = New XlsToMdbConverter
            Case "9440001"
                o = New EstimateSheetImporter2
            Case "9440002"
                o = New BreakdownSheetImporter
            Case "9990001"
                o = New MainCostSheetImporter
            Case Else
                ShowError()
                lRes = glUNDEFINEERRNO
                o = Nothing
        End Select
        If lRes = 0 Then
            'エクセル変換値の取得
            gclsXls.ProgressSub("エクセル変換の初期化中...", "2/4", 10)
            ' o is late-bound, so an importer only needs members with these names.
            ' XlsToMdbInitType runs first, then the three Get calls fill the ByRef arrays that
            ' OpenXlsBooks and the check step consume.
            o.XlsToMdbInitType()
            'ファイル名取得
            o.GetFileNames(sFileNames)
            'シート名取得
            o.GetSheetNames(sSheetNames)
            o.GetDocumentNames(sDocumentName)

            ' On return, nConvertFile(i) holds the index of the book containing sheet
            ' sSheetNames(i), or -1 when no opened book has it.
            Call OpenXlsBooks(sFileFullName, sFileNames, sSheetNames, xlsBook, nConvertFile) 'エクセル開く

            For lIdx = 0 To UBound(nConvertFile)
                ' Slots left at -1 are skipped, so a missing sheet or book produces no rows and
                ' raises no error.
                If nConvertFile(lIdx) > -1 Then
                    'ｷﾞｮｳ読み込み
                    o.XlsToMdb(xlsBook(nConvertFile(lIdx)), ThatsNull(sSheetNames(lIdx)))
                End If
            Next lIdx
            ' Books are closed before the duplicate check, which only reads and deletes table
            ' rows.
            Call CloseXls(xlsBook) 'エクセル閉じる
            gclsXls.ProgressSub("エクセル変換を終了中...", "4/4", 100)

            Call SetMdbStreamHeadCheckMultipleBook(sDocumentName)

        End If

        o = Nothing
        gclsXls = Nothing

        If lRes = 0 Then
            ' A count of zero for LineNo>-1 means nothing matched the format; the message is
            ' informational and lRes stays 0.
            If gclsDbWork.ExecuteScalarNum("SELECT COUNT(ReportId) FROM PdfStreamHead WHERE LineNo>-1") = 0 Then
                MsgBox("書式ファイルで定義されている情報と一致しなかったため、" & vbCrLf & "変換できませんでした。", vbOKOnly, "確認メッセージ")
            End If
        End If

        XlsToMdb = lRes
        If Err.Number <> 0 Then Err.Clear()
    End Function
    ''' <summary>
    ''' FormCheckMultipleBook returns a comma-separated list of semicolon-separated entries; an
    ''' empty string leaves the tables untouched.
    ''' </summary>
    Private Sub SetMdbStreamHeadCheckMultipleBook(ByRef sDocumentName(,) As String)
        On Error Resume Next 'エラーを無視して次の行へ
        Dim sCheckMultipleBook As String '同一ブック内同名シートありチェック用文字列
        Dim sCheckMultipleBooks() As String
        Dim sSelects() As String
        Dim sStarts() As String
        Dim sFinishs() As String
        Dim i As Integer
        Dim nReportId As Integer
        Dim nReportNo As Integer
        Dim nUserCode As Integer
        Dim nMiddlePage As Integer
        Dim dr() As System.Data.DataRow

        Using frmChk As FormCheckMultipleBook = New FormCheckMultipleBook
            sCheckMultipleBook = frmChk.CheckMultipleBook(sDocumentName)
            frmChk.Close()
            frmChk.Dispose()
        End Using
        If sCheckMultipleBook <> "" Then
            ' dt is read once, before any delete, and holds only LineNo=0 header rows; it supplies
            ' ReportNo for the multi-report case below.
            Using dt As System.Data.DataTable = gclsDbWork.DataTable("SELECT * FROM PdfStreamHead WHERE LineNo=0")
                sCheckMultipleBooks = Split(sCheckMultipleBook, ",")
                For i = 0 To UBound(sCheckMultipleBooks)
                    sSelects = Split(sCheckMultipleBooks(i), ";")
                    ' Pads each entry to three fields, so indexes 1 and 2 exist even for a short
                    ' entry such as "x;y".
                    ReDim Preserve sSelects(2)
                    Select Case ThatsNullNum(sSelects(0))
                        Case genumReport.eUtiwake
                            ' Here fields 1 and 2 are start and finish "page.line" pairs. For
                            ' example, start "2.0" and finish "3.40" delete rows with PageNo 2 to
                            ' 3 and LineNo 0 to 40; the line bounds apply on every page in the
                            ' range, not just the first and last.
                            sStarts = Split(sSelects(1), ".")
                            ReDim Preserve sStarts(1)
                            sFinishs = Split(sSelects(2), ".")
                            ReDim Preserve sFinishs(1)
                            gclsDbWork.Execute("DELETE FROM PdfStreamHead WHERE ReportId=4 AND " & _
                                "(PageNo>=" & ThatsNullNum(sStarts(0)) & " AND PageNo <=" & ThatsNullNum(sFinishs(0)) & ") AND " & _
                                "(LineNo>=" & ThatsNullNum(sStarts(1)) & " AND LineNo <=" & ThatsNullNum(sFinishs(1)) & ");")
                        ' For ReportId above 4, x is the user code and y the page. The ReportNo is
                        ' taken from the first LineNo=0 header row that matches, then all of that
                        ' report's rows are removed, on every page it runs over. ReportId values
                        ' below 4 are ignored.
                        Case Is > genumReport.eUtiwake '明細書ではなく、複数系の書類の場合
                            If Not dt Is Nothing Then
                                If dt.Rows.Count > 0 Then
                                    nReportId = CInt(ThatsNullNum(sSelects(0)))
                                    nUserCode = CInt(ThatsNullNum(sSelects(1)))
                                    nMiddlePage = CInt(ThatsNullNum(sSelects(2)))
                                    dr = dt.Select("ReportId=" & nReportId & " AND UserCode=" & nUserCode & " AND PageNo=" & nMiddlePage)
                                    If Not dr Is Nothing Then
                                        If dr.Length > 0 Then
                                            nReportNo = CInt(dr(0).Item("ReportNo"))
                                            gclsDbWork.Execute("DELETE FROM PdfStreamHead WHERE ReportId=" & nReportId & " AND ReportNo=" & nReportNo & ";")
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                Next i
            End Using
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    Private Sub OpenXlsBooks(ByVal sFileFullName As String, ByRef sFileNames() As String, ByRef sSheetNames() As String, ByRef xlsBook() As C1XLBook, ByRef nConvertFile() As Short)
        On Error Resume Next 'エラーを無視して次の行へ
        Dim lIdx As Integer 'インデックス
        Dim sCurDir, sFileName As String
        Dim sExt As String
        Dim lPos As Integer
        Dim lSheetIdx, lNameIdx As Integer
        Dim sPath As String


        sExt = ""
        ' Slashes are normalised so InStrRev finds the folder boundary; "C:/data/JobA_B.xls" gives
        ' sCurDir "C:\data\", base "JobA_B" and sExt ".xls".
        sFileFullName = Replace(sFileFullName, "/", "\")
        lPos = InStrRev(sFileFullName, "\")

        ' With no folder part, only sFileNames is reset and no book is opened.
        If lPos = 0 Then
            ReDim sFileNames(0)
            Exit Sub
        End If
        sCurDir = Left(sFileFullName, lPos) 'カレントディレクトリー
        sFileName = Mid(sFileFullName, lPos + 1)
        lPos = InStrRev(sFileName, ".")
        If lPos > 0 Then
            sExt = Mid(sFileName, lPos)
            sFileName = Left(sFileName, lPos - 1)
        End If
        ' Strips a known suffix from the base name, e.g. with "_B" the base "JobA_B" becomes
        ' "JobA". The upper-cased tail is compared to the suffix as given, so a suffix containing
        ' lower-case letters never matches, and stripping is cumulative across entries.
        For lIdx = 0 To UBound(sFileNames)
            If Len(sFileNames(lIdx)) > 0 Then
                If UCase(Right(sFileName, Len(sFileNames(lIdx)))) = sFileNames(lIdx) Then
                    sFileName = Left(sFileName, Len(sFileName) - Len(sFileNames(lIdx)))
                End If
            End If
        Next
        ReDim gsXlsFileNames(UBound(sFileNames))
        ReDim xlsBook(UBound(sFileNames))
        ' "*" in the first slot means every sheet; otherwise there is one slot per requested name,
        ' and every slot starts at -1.
        If sSheetNames(0) <> "*" Then '個別項目
            ReDim nConvertFile(UBound(sSheetNames))
        Else '全項目
            ReDim nConvertFile(0)
        End If
        For lIdx = 0 To UBound(nConvertFile)
            nConvertFile(lIdx) = -1
        Next lIdx
        For lIdx = 0 To UBound(sFileNames)
            'ファイル名を配列に取得
            gsXlsFileNames(lIdx) = sCurDir & sFileName & sFileNames(lIdx) & sExt
            'Excelを開く
            sPath = sCurDir & sFileName & sFileNames(lIdx) & sExt
            sPath = CheckFileNameLength(sPath)
            If Dir(sPath) <> "" Then
                If OpenXlsBook(sPath, xlsBook(lIdx)) = 0 Then
                    'シート選択個別の処理
                    If sSheetNames(0) <> "*" Then '個別の項目の場合
                        For lSheetIdx = 0 To xlsBook(lIdx).Sheets.Count - 1
                            ' Names are scanned from last to first, and Exit For stops at the
                            ' first hit, so duplicate names assign only the highest slot; a later
                            ' book overrides an earlier one for the same name.
                            For lNameIdx = UBound(sSheetNames) To 0 Step -1
                                If xlsBook(lIdx).Sheets(lSheetIdx).Name = sSheetNames(lNameIdx) Then
                                    nConvertFile(lNameIdx) = lIdx
                                    Exit For
                                End If
                            Next
                        Next
                    Else '全項目の場合

                        'シート数の配列の添字設定
                        ReDim sSheetNames(xlsBook(lIdx).Sheets.Count - 1)
                        ' In all-sheets mode both arrays are rebuilt without Preserve for each
                        ' opened book, so with several books only the last one opened supplies
                        ' sheets.
                        ReDim nConvertFile(xlsBook(lIdx).Sheets.Count - 1)
                        For lSheetIdx = 0 To UBound(nConvertFile)
                            'シート名配列にシート名をセット
                            sSheetNames(lSheetIdx) = xlsBook(lIdx).Sheets(lSheetIdx).Name
                            nConvertFile(lSheetIdx) = lIdx
                        Next
                    End If

                End If
            End If
        Next lIdx
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Private Sub CloseXls(ByRef xlsBook() As C1XLBook)
        On Error Resume Next 'エラーを無視して次の行へ
        Dim lIdx As Integer

        ' An unallocated array makes UBound raise; that error is skipped and nothing is disposed.
        For lIdx = 0 To UBound(xlsBook)
            If Not xlsBook(lIdx) Is Nothing Then
                Call xlsBook(lIdx).Dispose()
                xlsBook(lIdx) = Nothing
            End If
        Next lIdx
        ' Each book is disposed and its slot cleared before GC.Collect forces a collection.
        GC.Collect()
        If Err.Number <> 0 Then Err.Clear()
    End Sub
    Private Sub InitDocumentName(ByRef sDocumentName(,) As String)
        On Error Resume Next 'エラーを無視して次の行へ
        Dim e As genumReport
        Dim sTmp As String = ""
        Dim sTmpNo As String = ""
        ' Row 0 holds each report's display name. Row 1 holds a comma-separated pair of strings,
        ' e.g. "第,号代価表" splits into "第" and "号代価表", while "," gives an empty pair.
        ReDim sDocumentName(1, genumReport.eEnd - 1)
        ' sTmp and sTmpNo are not reset on each pass, so a member in this range without a Case
        ' would copy the previous member's strings.
        For e = genumReport.eInfo To genumReport.eEnd - 1
            Select Case e
                Case genumReport.eInfo
                    sTmp = "情報"
                    sTmpNo = ","
                Case genumReport.eCover
                    sTmp = "表紙"
                    sTmpNo = ","
                Case genumReport.eKutiwake
                    sTmp = "工種内訳書"
                    sTmpNo = ","
                Case genumReport.eUtiwake
                    sTmp = "内訳書"
                    sTmpNo = ","
                Case genumReport.eMeisai
                    sTmp = "明細書"
                    sTmpNo = "第,号明細書" '2008.01.10
                Case genumReport.eDaika1
                    sTmp = "代価表A"
                    sTmpNo = "第,号代価表"
                Case genumReport.eDaika2
                    sTmp = "代価表B"
                    sTmpNo = "第,号代価表"
                Case genumReport.eDaika3
                    sTmp = "代価表C"
                    sTmpNo = "第,号代価表"
                Case genumReport.eDaika4
                    sTmp = "代価表D"
                    sTmpNo = "第,号代価表"
                Case genumReport.eDaika5
                    sTmp = "代価表E"
                    sTmpNo = "第,号代価表"
                Case genumReport.eOther
                    sTmp = "他書類"
                    sTmpNo = ","
            End Select
            sDocumentName(0, e) = sTmp
            sDocumentName(1, e) = sTmpNo
        Next e
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Follows the same flow as XlsToMdb, but loads the CSV format list, accepts only id "1010013"
    ''' and opens no workbook.
    ''' </summary>
    Public Function CsvToMdb(ByVal sFileFullName As String, ByVal sDbWorkPath As String, ByVal sDefPath As String, ByVal lFlg As Integer, ByVal frmParent As System.Windows.Forms.Form) As Integer
        On Error Resume Next 'エラーを無視して次の行へ
        'ワークテーブルを作成する

        Dim sDefId As String '書式ファイルＩＤ
        Dim lRes As Integer 'リターン値
        Dim o As Object 'オブジェクト
        Dim sFileNames(), sSheetNames() As String '対象ファイル英名
        Dim sDocumentName(,) As String '対応表紙名(0:日、1:場合分け子番号)
        Dim xlsBook() As C1XLBook = Nothing 'エクセルブック
        Dim nConvertFile() As Short '処理対象ブック(エクセルブック番号<-nConvertFile(シート番号))
        Dim lIdx As Integer 'インデックス

        lRes = 0 'とりあずエラーなし
        mbCancel = False 'キャンセル解除
        gbDebugMultiBookAutoSelect = ((lFlg And 1) > 0)
        gsXlsFileNameOriginal = sFileFullName
        gclsDbWork.ConnectionPath = sDbWorkPath '書式ワーク用Ｄｂパスセット
        gfrmParent = frmParent
        gsAppPath = My.Application.Info.DirectoryPath '自身のパス
        Select Case Right(gsAppPath, 1)
            Case "\", "/"
            Case Else
                gsAppPath = gsAppPath & "\"
        End Select
        'プログラムに必要なデータの初期化
        Call InitDefListCsv() 'CSV書式ファイルリスト初期化
        Call InitColName() '表ヘッダー列名初期化

        If sDefPath = "" Then 'パスが指定されていない場合
            Using frmDefOpen As FormDefOpen = New FormDefOpen
                'ファイル選択ダイアログを出す
                frmDefOpen.ShowDialog(frmParent) '書式ファイルチョイスダイアログ表示
                mbCancel = frmDefOpen.Cancel 'キャンセルが押されていたら
                sDefId = frmDefOpen.DefId '選択された書式Ｉｄ取得
                frmDefOpen.Close()
                frmDefOpen.Dispose()
            End Using
            If mbCancel = True Then Return lRes
        Else 'パスが指定されている場合
            sDefId = sDefPath.Substring(0, 7) '書式名抽出
            If sDefId = "" Then 'それでもNothingだったら
                MsgBox("書式ファイルが存在しません")
                mbCancel = True 'キャンセルにする
                Return lRes
            End If
        End If
        'エクセル変換の準備
        Call ProgressSub("CSVファイル変換の初期化中...", "1/4", 0)
        'もしワークテーブルの内容が存在する場合は削除する
        gclsDbWork.Execute("DELETE * FROM PdfStreamTj WHERE 1;")
        gclsDbWork.Execute("DELETE * FROM PdfStreamHead WHERE 1;")

        'エクセル変換の準備中です・・(仮にパー）
        'ファイル情報初期化
        ReDim sDocumentName(1, 0)
        'ファイル名初期化
        ReDim sFileNames(0)
        ReDim sSheetNames(0)
        ' nConvertFile's single element stays 0, the Short default, so the loop below calls
        ' CsvToMdb exactly once with the whole file path.
        ReDim nConvertFile(0)

        '対応表紙名初期化
        Call InitDocumentName(sDocumentName)
        gclsXls = Me
        Select Case sDefId
            Case "1010013"
                o = New Class1010013Csv
            Case Else
                ShowError()
                lRes = glUNDEFINEERRNO
                o = Nothing
        End Select
        If lRes = 0 Then
            'エクセル変換値の取得
            gclsXls.ProgressSub("CSVファイル変換の初期化中...", "2/4", 10)
            ' No file or sheet names are requested; the importer is handed sFileFullName directly.
            o.CsvToMdbInitType()
            'ファイル情報取得
            o.GetDocumentNames(sDocumentName)
            For lIdx = 0 To UBound(nConvertFile)
                If nConvertFile(lIdx) > -1 Then
                    'ｷﾞｮｳ読み込み
                    o.CsvToMdb(sFileFullName)
                End If
            Next lIdx
            gclsXls.ProgressSub("CSVファイル変換を終了中...", "4/4", 100)

            ' The same duplicate-removal step runs on the CSV output.
            Call SetMdbStreamHeadCheckMultipleBook(sDocumentName)

        End If

        o = Nothing
        gclsXls = Nothing

        If lRes = 0 Then
            ' As in XlsToMdb, an empty result only shows a message and lRes stays 0.
            If gclsDbWork.ExecuteScalarNum("SELECT COUNT(ReportId) FROM PdfStreamHead WHERE LineNo>-1") = 0 Then
                MsgBox("書式ファイルで定義されている情報と一致しなかったため、" & vbCrLf & "変換できませんでした。", vbOKOnly, "確認メッセージ")
            End If
        End If

        CsvToMdb = lRes
        If Err.Number <> 0 Then Err.Clear()
    End Function
End Class
