' Shared helpers for reading and writing settings in XML files laid out as Root/section/key and in
' INI files through kernel32, turning loose values and text into strings or Decimals, rounding
' Decimals, loading and cleaning C1Excel workbooks, shortening long paths, and staging report
' lines in gclsDbWork. Most routines run under On Error Resume Next and clear the error before
' returning, so a failure comes back as a default such as "" or 0 rather than an exception.
' GetLocalSettingStr chains GetLocalSettingFilePath, which depends on gsAppPath, into
' GetXmlSettingStr. GetNumInText, SaveDBLineData, Round and GetNumericString all convert values
' through ThatsNull and ThatsNullNum.
Imports System.Runtime.InteropServices
Imports C1.C1Excel

Friend Module ModuleProc

    ''' <summary>
    ''' Declared Ansi, so the API writes into the caller's preallocated string, and the caller must
    ''' size that string and cut it at the first null character, as GetIniStr does.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns the number of characters copied into the StringBuilder, or 0 when the path cannot be
    ''' resolved, for example when it does not exist yet; ToShortPathName treats any value above 0
    ''' as success.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetShortPathName", CharSet:=CharSet.Auto)>
    Private Function GetShortPathName(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpszLongPath As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpszShortPath As Text.StringBuilder, ByVal cchBuffer As Integer) As Integer
    End Function

    ''' <summary>
    ''' The result does not depend on s; ThatsNull only turns Chr's result into a String.
    ''' </summary>
    Private Function GetPNumString(s As String) As String
        Return ThatsNull(Chr(112)) '「p」⇒Integer 112 String "p"
    End Function

    ' Shows the current error. The error is left for the caller to clear.
    Friend Sub ShowError()
        MsgBox("エラーが発生しました。" & vbCrLf & vbCrLf & Err.Number & vbTab & Err.Description,
               MsgBoxStyle.OkOnly, "エラーメッセージ")
    End Sub

    ''' <summary>
    ''' Joins fixed pieces around the GetPNumString character, so the first value given to sP is
    ''' discarded; GetShortP builds the same start with one pair fewer, so its result is a prefix of
    ''' this one.
    ''' </summary>
    Friend Function GetLongP() As String
        On Error Resume Next

        Dim sP As String = "abcdefgh"
        sP = GetPNumString(sP)
        Dim sB As String = "B"
        Dim sO As String = "o"
        sO &= "n"
        sP = "L" & sP & sB & sO & sB & sO
        If Err.Number <> 0 Then Err.Clear()

        Return sP
    End Function

    Friend Function GetShortP() As String
        On Error Resume Next

        Dim sP As String = "abcde"
        sP = GetPNumString(sP)
        Dim sB As String = "B"
        Dim sO As String = "o"
        sO &= "n"
        sP = "L" & sP & sB & sO
        If Err.Number <> 0 Then Err.Clear()

        Return sP
    End Function


    ''' <summary>
    ''' sPath is not changed even though it is ByRef. The result ends in exactly one added
    ''' backslash: "C:\a" becomes "C:\a\", "C:\a\" comes back as is, and "" becomes "\".
    ''' </summary>
    Friend Function AddYenMark(ByRef sPath As String) As String
        On Error Resume Next

        If Right(sPath, 1) = "\" Then
            AddYenMark = sPath
        Else
            AddYenMark = sPath & "\"
        End If
        If Err.Number <> 0 Then Err.Clear()

    End Function

    '--- XMLファイルセクションキー設定処理 ---
    Friend Sub PutXmlSetting(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        ' Nothing is written when the file is missing. sSection and sKey are joined straight into
        ' the XPath, so each must be a valid element name.
        On Error Resume Next
        Dim objXml As New Xml.XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities named in the file.
        objXml.XmlResolver = Nothing
        If System.IO.File.Exists(sFileFullName) Then
            objXml.Load(sFileFullName)
            Dim objNodes As Xml.XmlNodeList = objXml.SelectNodes("Root/" & sSection & "/" & sKey)
            If objNodes.Count > 0 Then
                For Each objNode As Xml.XmlNode In objNodes
                    '--- 対象になるのは1個だけ ---
                    objNode.InnerText = sValue
                    Exit For
                Next
                '--- 該当が無ければキーを追加 ---
            Else
                '--- 現状必要なし ---
            End If
            ' The file is saved again even when no node matched and nothing changed.
            objXml.Save(sFileFullName)
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    '--- XMLファイルセクションキー取得処理 ---
    Friend Function GetXmlSettingStr(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String) As String
        ' Returns the text of the first Root/section/key match, or "" when the file is missing,
        ' nothing matches or Load fails; an empty element also gives "".
        On Error Resume Next

        Dim objXml As New Xml.XmlDocument
        objXml.XmlResolver = Nothing
        Dim sValue As String = ""
        If System.IO.File.Exists(sFileFullName) Then
            objXml.Load(sFileFullName)
            Dim objNodes As Xml.XmlNodeList = objXml.SelectNodes("Root/" & sSection & "/" & sKey)
            For Each objNode As Xml.XmlNode In objNodes
                '--- 対象になるのは1個だけ ---
                sValue = objNode.InnerText
                Exit For
            Next
            objNodes = Nothing
            objXml = Nothing
        End If
        If Err.Number <> 0 Then Err.Clear()

        Return sValue
    End Function

    '--- XMLファイルセクションキー取得処理 ---
    Friend Function GetXmlSettingNum(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String) As Decimal
        ' The first match goes through ThatsNullNum, so "12.5" gives 12.5 and text that is not
        ' numeric gives 0, the same as a missing file or key.
        On Error Resume Next

        Dim objXml As New Xml.XmlDocument
        objXml.XmlResolver = Nothing
        Dim dValue As Decimal = 0.00
        If System.IO.File.Exists(sFileFullName) Then
            objXml.Load(sFileFullName)
            Dim objNodes As Xml.XmlNodeList = objXml.SelectNodes("Root/" & sSection & "/" & sKey)
            For Each objNode As Xml.XmlNode In objNodes
                '--- 対象になるのは1個だけ ---
                dValue = ThatsNullNum(objNode.InnerText)
                Exit For
            Next
            objXml = Nothing
            If Err.Number <> 0 Then Err.Clear()
        End If

        Return dValue
    End Function

    '--- ローカル設定情報ファイルの指定セクションに存在するキーの値を取得する処理 ---
    Friend Function GetLocalSettingStr(ByVal sSection As String, ByVal sKey As String, ByVal bShowErrMessage As Boolean) As String
        On Error Resume Next

        ' bShowErrMessage is passed on so the missing-file message can be suppressed; the result
        ' is then "".
        Dim sFileFullName As String = GetLocalSettingFilePath(bShowErrMessage)
        If sFileFullName <> "" Then
            GetLocalSettingStr = GetXmlSettingStr(sFileFullName, sSection, sKey)
        Else
            GetLocalSettingStr = ""
        End If
        If Err.Number <> 0 Then Err.Clear()

    End Function

    ''' <summary>
    ''' gsAppPath is joined directly to the file name, so it must already end in a backslash. The
    ''' result is "" when the file is missing.
    ''' </summary>
    Friend Function GetLocalSettingFilePath(Optional bShowErrMessage As Boolean = True) As String
        Dim sFileName As String = "LandSetting.xml"
        GetLocalSettingFilePath = gsAppPath & sFileName
        If Not System.IO.File.Exists(GetLocalSettingFilePath) Then
            If bShowErrMessage Then MsgBox("ファイル「" & sFileName & "」が見つかりません",
                                           MsgBoxStyle.OkOnly, "エラーメッセージ")
            GetLocalSettingFilePath = ""
        End If
    End Function

    Friend Function ThatsNull(ByVal vValue As Object) As String
        '-----------------------------------
        ' 機能     :ヌルを空白化処理 
        ' 返り値   :戻り値　正常時：取得値
        '           　　　　　異常時：""
        ' 機能説明 :値がNullならば””に変換
        ' 備考     :
        '-----------------------------------
        Try
            ' The DBNull test lets database field values be passed straight in; any other object
            ' uses ToString, so numbers come back in the current culture's format.
            If vValue Is Nothing OrElse IsDBNull(vValue) Then
                ThatsNull = ""
            Else
                ThatsNull = vValue.ToString
            End If
        Catch
            ThatsNull = ""
            Err.Clear()
        End Try
    End Function

    Friend Function ThatsNullNum(ByVal vValue As Object) As Decimal
        '-----------------------------------
        ' 機能     :真のヌルであっても数値変換可能な値は数値に変換(小数点は含まれると期待)処理 
        ' 返り値   :戻り値　正常時：取得値
        '           　　　　　異常時：0
        ' 機能説明 :値がnullでは直接指定できないので間接的に数値への変換を試みる
        ' 備考     :「0」も「1」も「True」と評価されるので""(空白)にして比較する事はできない
        '-----------------------------------
        Try
            ' IsNumeric guards CDec and is false for Nothing, so Nothing and text such as "abc"
            ' both give 0.
            If Not IsNumeric(vValue) Then     '数値でない
                ThatsNullNum = 0D
            Else
                ThatsNullNum = CDec(vValue)
            End If
        Catch
            ThatsNullNum = 0D
            Err.Clear()
        End Try
    End Function

    Friend Function DeleteDoubleSpace(ByVal sText As String) As String
        '-----------------------------------
        ' 機能     :連続するスペースを一つにして返す処理 
        ' 返り値   :戻り値　正常時：取得値
        '           　　　　　異常時：0
        ' 機能説明 :
        ' 備考     :
        '-----------------------------------
        On Error Resume Next

        Dim lWkChar As Integer
        ' Replace works on pairs that do not overlap, so one pass only halves a run and the loop
        ' repeats until none is left: 5 spaces become 3, then 2, then 1. Half-width and full-width
        ' runs are collapsed separately, so a mixed pair is kept.
        lWkChar = InStr(sText, "  ")
        Do While lWkChar > 0
            sText = Replace(sText, "  ", " ")
            lWkChar = InStr(sText, "  ")
        Loop
        lWkChar = InStr(sText, "　　")
        Do While lWkChar > 0
            sText = Replace(sText, "　　", "　")
            lWkChar = InStr(sText, "　　")
        Loop
        DeleteDoubleSpace = sText

        If Err.Number <> 0 Then Call ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

    Friend Function GetNumInText(ByVal sText As String) As Decimal
        '-----------------------------------
        ' 機能     :文字列の最初の数字部分を取得する処理 
        ' 返り値   :戻り値　正常時：取得値
        '           　　　　　異常時：0
        ' 機能     :
        ' 備考     :
        '-----------------------------------
        On Error Resume Next

        ' Trace of "計-1,234.5円": the minus sets bMinus, the comma is skipped, the digits and first
        ' point build "1234.5", and 円 ends the scan, giving -1234.5. A minus is taken anywhere
        ' before the first digit, so "A-B3" gives -3.
        Dim lCnt As Integer, sWork As String, sInt As String = ""
        Dim bInt As Boolean, bDec As Boolean, bMinus As Boolean
        For lCnt = 1 To Len(sText)
            sWork = Mid(sText, lCnt, 1)
            Select Case sWork       '文字列の頭から調べ、最初の数字と小数点だけ取得、最初のマイナスは数字の前でのみ使う
                Case "0" To "9"             '半角数字
                    sInt = sInt & sWork
                    bInt = True
                Case "０" To "９"           '全角数字
                    ' Full-width digits are narrowed so that ThatsNullNum sees ordinary digits.
                    sInt = sInt & StrConv(sWork, vbNarrow)
                    bInt = True
                Case "."                    '小数点
                    If bInt Then
                        If Not bDec Then
                            sInt = sInt & sWork
                            bDec = True
                        Else        '2回目は終わり
                            Exit For
                        End If
                    Else
                        ' A point before any digit gets a 0 in front, so ".5" becomes "0.5"; it
                        ' also counts as the one allowed point.
                        sInt = sInt & "0" & sWork
                        bInt = True
                        bDec = True
                    End If
                Case "-"                    'マイナス
                    If bInt Then
                        Exit For                '先に整数・小数が見つかったら後のマイナスは無い
                    Else
                        If Not bMinus Then     '整数・小数前にマイナスがあったら
                            bMinus = True      '再度見つかるようなら処理を終了
                        Else
                            Exit For
                        End If
                    End If
                Case ","                    '整数の場合の三桁区切りを考慮
                    '何もしない
                Case Else
                    If bInt Then Exit For   '最初の1数字目が見つかって違う文字なら終了
            End Select
        Next
        '一旦、戻り値を直接数値型（Decimal）にしてから戻すとなぜか小数点が消えるのでここは文字列型を経由
        If Len(sInt) > 0 Then
            ' When no digit was found, sInt is empty and the function keeps its default of 0.
            If bMinus Then
                GetNumInText = ThatsNullNum(sInt) * -1
            Else
                GetNumInText = ThatsNullNum(sInt)
            End If
        End If

        If Err.Number <> 0 Then Call ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

    Friend Function OpenXlsBook(ByVal sFileFullName As String, ByRef xlsBook As C1XLBook) As Integer
        On Error Resume Next
        ' The caller's previous book is disposed and the ByRef variable always receives the new
        ' instance, even if Load then fails.
        If Not xlsBook Is Nothing Then xlsBook.Dispose()
        xlsBook = New C1XLBook
        xlsBook.Load(sFileFullName)
        If xlsBook Is Nothing Then
            MsgBox("エクセル変換の初期化に失敗しました。" & vbCrLf & vbCrLf & Err.Number & vbTab & Err.Description,
                   MsgBoxStyle.OkOnly, "確認メッセージ")
            If Err.Number = 0 Then
                OpenXlsBook = 999
                Exit Function
            End If
        End If

        ' A failed Load arrives here: the error is shown, its number returned and then cleared.
        ' Success leaves the default return value 0.
        If Err.Number <> 0 Then
            MsgBox("エクセル変換の初期化に失敗しました。" & vbCrLf & vbCrLf & Err.Number & vbTab & Err.Description,
                   MsgBoxStyle.OkOnly, "確認メッセージ")
            OpenXlsBook = Err.Number
            Err.Clear()
        End If
    End Function

    '------------------------------------
    ' 機能     :ファイル名250文字超えチェック
    ' 返り値   :strFileName:
    ' 機能説明 : 
    ' 備考     : 
    '------------------------------------
    Friend Function CheckFileNameLength(ByVal sFileName As String) As String
        On Error Resume Next

        ' Length is counted in Shift_JIS bytes, so full-width characters count twice: 140 of them
        ' make 280 bytes and the path is shortened.
        If Text.Encoding.GetEncoding("Shift_JIS").GetBytes(sFileName).Length >= 260 Then
            sFileName = ToShortPathName(sFileName)
        End If

        CheckFileNameLength = sFileName
    End Function

    Private Function ToShortPathName(ByVal sPathName As String) As String

        ToShortPathName = ""
        Dim lCName As Integer
        Dim lCnt As Integer
        Dim sLeft As String = ""
        Dim sRight As String = ""
        Dim lIdx As Integer

        Const lBufLen As Integer = 1023
        Dim sBufWk As New Text.StringBuilder(lBufLen) '新しいインスタンスの初期化
        ' The whole path is tried first; this fails when the file does not exist yet, and the
        ' fallback below is then used.
        lCName = GetShortPathName(sPathName, sBufWk, sBufWk.Capacity)
        If lCName > 0 Then
            ToShortPathName = sBufWk.ToString
        Else
            lIdx = Len(sPathName)
            ToShortPathName = sPathName
            ' Runs once for each backslash but one, so the drive root is never tried alone. For
            ' "C:\A\B\new.xls" it tries "C:\A\B\", with "new.xls" as the remainder, and then
            ' "C:\A\", with "B\new.xls" as the remainder.
            For lCnt = 1 To Len(sPathName) - Len(Replace(sPathName, "\", "")) - 1    '上のフォルダ数だけ繰り返し（最後は完全短縮名を取得）
                lIdx = InStrRev(sPathName, "\", lIdx - 1)
                If lIdx > -1 Then
                    sLeft = Left(sPathName, lIdx)
                    sRight = Mid(sPathName, lIdx + 1)
                    ' The longest folder prefix that can be shortened is used, and its unshortened
                    ' remainder is appended at the end.
                    lCName = GetShortPathName(sLeft, sBufWk, sBufWk.Capacity)
                    If lCName > 0 Then
                        ToShortPathName = sBufWk.ToString
                        Exit For
                    End If
                End If
            Next
            ' When no folder could be shortened the path stays as it was.
            If lCName = 0 Then sRight = ""
        End If

        ' When the first call succeeded, sRight is still "", so the full short path is returned
        ' unchanged.
        ToShortPathName = ToShortPathName & sRight
    End Function

    '---------------------------------
    '機能      : 文字列の行頭と行末のスペースをトリムする
    '機能説明  : 
    '返り値    :
    '備考      : 
    '---------------------------------
    Friend Function TrimMultiline(ByVal sSource As String) As String
        On Error Resume Next

        Dim sLine As String() = Nothing
        Dim sTrimmed As String = ""
        ' Lines are split on LF only, and VB Trim removes only half-width spaces at each end.
        sLine = Split(sSource, vbLf)
        For Each s As String In sLine
            sTrimmed &= vbLf & Trim(s)
        Next
        ' Each line was joined with a leading vbLf, so dropping the first character removes only
        ' the extra one at the front; empty input gives "".
        TrimMultiline = Mid(sTrimmed, Len(vbLf) + 1)
    End Function

    '--- 保存エリアに帳票ライン情報を追加 ---
    Friend Sub SaveDBLineData(ByRef eReportId As genumReport, ByRef lReportNo As Integer, ByRef lLineNo As Integer, ByRef lPageNo As Integer, ByRef sLine() As String)
        On Error Resume Next

        ' One row is built between AddNew and AddUpdate, with a field for each column 18 through
        ' 39. sLine must have at least 40 elements, and gsColName must cover those indexes.
        gclsDbWork.AddNew("PdfStreamHead")
        gclsDbWork.AddData("ReportId", eReportId)
        gclsDbWork.AddData("ReportNo", lReportNo)
        gclsDbWork.AddData("LineNo", lLineNo)
        gclsDbWork.AddData("PageNo", lPageNo)

        Dim lCnt As Integer

        For lCnt = 18 To 39 'sLine(0)～(17)は設定ファイル情報（帳票NO,ページNO,ライン番号など）のためsLine(18)～が本文列
            sLine(lCnt) = Replace(Trim(sLine(lCnt)), "　", " ")
            Select Case lCnt
                ' The title keeps its inner double spaces, numeric columns go through ThatsNullNum
                ' (text that is not numeric gives 0), and all other columns have their space runs
                ' collapsed.
                Case 26 'タイトル文字列
                    gclsDbWork.AddData(gsColName(lCnt), sLine(lCnt))
                Case 27 To 32 '数値項目
                    gclsDbWork.AddData(gsColName(lCnt), ThatsNullNum(sLine(lCnt)))
                Case Else
                    gclsDbWork.AddData(gsColName(lCnt), DeleteDoubleSpace(sLine(lCnt)))
            End Select
        Next
        gclsDbWork.AddUpdate()

        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Friend Sub ReplaceNotReadUnicode(ByRef xlsSheet As XLSheet, lFindCharCode As Integer, sReplaceString As String)
        On Error Resume Next
        ' Cell (1,1) is overwritten with the search character during the scan and restored
        ' afterwards, with its own type and its own search characters replaced. Under Resume Next
        ' the restore still runs if a step in between fails.
        Dim vSavedA1 As Object = xlsSheet(1, 1).Value
        ' ChrW takes a single UTF-16 code unit, so lFindCharCode must lie between -32768 and
        ' 65535, and a character outside the Basic Multilingual Plane cannot be searched as one
        ' unit.
        Dim sFindChar As String = ChrW(lFindCharCode)
        xlsSheet(1, 1).Value = sFindChar
        '使用範囲全部を対象に検索・置換
        For lRow As Integer = 0 To xlsSheet.Rows.Count - 1
            For lColumn As Integer = 0 To xlsSheet.Columns.Count - 1
                ' Every cell value is read as text, but only cells whose text contains the
                ' character are rewritten, so numeric cells are left with their type.
                Dim sTarget As String = ThatsNull(xlsSheet(lRow, lColumn).Value)
                If sTarget.Length > 0 Then
                    If sTarget.IndexOf(sFindChar) > -1 Then
                        xlsSheet(lRow, lColumn).Value = sTarget.Replace(sFindChar, sReplaceString)
                    End If
                End If
            Next
        Next
        xlsSheet(1, 1).Value = If(TypeOf vSavedA1 Is String, Replace(vSavedA1, sFindChar, sReplaceString), vSavedA1)

        If Err.Number <> 0 Then Err.Clear()
    End Sub

    '-----------------------------------
    ' 機能     : INI文字列取得処理
    ' 返り値   : INI文字列
    ' 機能説明 : 指定されたセクションのキーに設定された文字列を返す
    ' 備考     : 
    '-----------------------------------
    Friend Function GetIniStr(ByVal sFileFullName As String, ByVal sSection As String, ByVal sKey As String) As String
        '文字列一時格納領域
        Dim sTarget As String
        ' The buffer holds 640 characters. The API fills it up to a null character, which
        ' DelApiNullChar then cuts off, and a missing key writes the "" default, so the result is
        ' "".
        sTarget = New String(" "c, 640)

        '検索結果文字列格納エリア
        Dim ln As Integer
        Call GetPrivateProfileString(sSection, sKey, "", sTarget, 640, sFileFullName)
        GetIniStr = DelApiNullChar(sTarget)  'ヌルキャラクタの削除
        '改行対応
        ln = InStr(GetIniStr, "\n")
        ' Only the first literal backslash-n pair becomes CRLF: "a\nb\nc" comes back as "a", CRLF,
        ' then "b\nc".
        If ln > 0 Then
            GetIniStr = Left(GetIniStr, ln - 1) & vbCrLf & Mid(GetIniStr, ln + 2, Len(GetIniStr))
        End If
    End Function

    '-----------------------------------
    ' 機能     : ヌルキャラクタの削除 
    ' 返り値   : ヌルキャラクタを削除した文字列 
    ' 機能説明 : ヌルキャラクタを含んだ文字列のヌルキャラクタを含まない部分を返す 
    ' 備考     : 
    '-----------------------------------
    Friend Function DelApiNullChar(ByVal Str As String) As String
        On Error Resume Next

        Dim ln As Integer
        ' Returns the text before the first null character, or the whole string when there is
        ' none.
        ln = InStr(Str, vbNullChar)
        If ln > 0 Then
            DelApiNullChar = Left(Str, ln - 1)
        Else
            DelApiNullChar = Str
        End If

        If Err.Number <> 0 Then Err.Clear()

    End Function


#Region "ROUND処理"
    ''(ROUND処理)数値を切り下げ
    Public Function RoundDown(ByVal x As Decimal, ByVal n As Integer) As [Decimal]
        On Error Resume Next
        ' n is the number of decimal places kept, and t is 0 only when Math.Pow underflows for a
        ' very large negative n, in which case 0 is returned.
        Dim t As Double = Math.Pow(10, n)    ' 10^n
        Dim dResult As Double
        If t = 0 Then Exit Function
        ' Positive values are truncated and negative values are floored, so both move downward:
        ' 1.25 with n=1 gives 1.2, and -1.25 gives Int(-12.5)=-13, which is -1.3.
        If x >= 0 Then
            'Decimal型は自動型判断だと小数点3位までしか丸めないので安心
            If n < -4 Then       '小数点以下４桁より上を切り捨てる場合
                ' For n=-5 and x=1234567: x*t is 12.34567, truncated to 12, divided by 0.0001 to
                ' give 120000, then divided by t*10000=0.1 as a Decimal to give 1200000.
                dResult = Fix(x * t) / 0.0001    '取得分を一旦小数点４桁下げてから
                RoundDown = dResult / ThatsNullNum(t * 10000) '最後に戻す
            Else
                RoundDown = Fix(x * ThatsNullNum(t)) / t                        ' 小数部分を取り除く
            End If
        Else
            If n < -4 Then          '小数点以下４桁より下を切り捨てる場合
                dResult = Int(x * t) / 0.0001    '取得分を一旦小数点４桁下げてから
                RoundDown = dResult / ThatsNullNum(t * 10000) '最後に戻す
            Else
                RoundDown = Int(x * t) / t                        ' 小数部分を取り除く
            End If
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Function

    Public Function Round(ByVal x As Double, ByVal n As Integer) As [Decimal]
        On Error Resume Next
        ' Rounds half away from zero: 2.5 gives 3, -2.5 gives -3, and 1.24 with n=1 gives 12.4, so
        ' 12/10 = 1.2.
        Dim v As Double = Math.Pow(10, n)
        Round = 0
        If v = 0 Then Exit Function
        Dim xWk As [Decimal] = CDec(x * v)
        If x >= 0 Then
            If CDec(xWk - Fix(xWk)) >= 0.5 Then
                Round = CDec(Fix(xWk) + 1) / v
            Else
                Round = Fix(xWk) / v
            End If
        Else
            ' For negative values the fraction is negative, so its absolute value is compared with
            ' 0.5 and the result is moved one step further below zero.
            If ThatsNullNum(Math.Abs(xWk - Fix(xWk))) >= 0.5D Then
                Round = CDec(Fix(xWk) - 1) / v
            Else
                Round = Fix(xWk) / v
            End If
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Function

#End Region

#Region "Helper"
    '--- COMオブジェクト関連の解制処理 ---
    Friend Sub ReleaseObject(Of T)(ByRef o As T, Optional ByVal force As Boolean = False)

        On Error Resume Next
        ' Objects that are not COM objects are left alone and the reference is not cleared. force
        ' drops every runtime reference at once, while the default releases only one.
        If Not o Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(o) Then
                If force Then
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
                End If
                o = Nothing
            End If
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Friend Function GetNumericString(ByVal sValue As String) As String
        On Error Resume Next
        Dim sWork As String = ""

        ' Numeric text is sent through Decimal and back: "1,000" becomes "1000", "12.50" keeps its
        ' scale as "12.50", and text that is not numeric gives "".
        If IsNumeric(sValue) Then
            sWork = ThatsNull(ThatsNullNum(sValue))
        Else
            sWork = ""
        End If

        If Err.Number <> 0 Then Err.Clear()
        Return sWork
    End Function

#End Region

End Module
