' Holds the shared state for importing breakdown documents from Excel files: paths, the Excel
' worker, a working database handle, the table of supported document layouts, and the column-name
' table. InitDefList and InitDefListCsv both rebuild the same gsDefList array, so whichever runs
' last decides its contents. InitColName maps genumCol values to the upper-case names used as
' keys. SetMdbStreamHeadUpperStand works on the PdfStreamHead table through gclsDbWork and fills
' header rows of one report from detail rows of the others.
Option Strict Off
Option Explicit On
Module ModuleXls
	
	Friend gsAppPath As String
    Friend gsMLAppPath As String
    Friend gsYear As Integer = 2018
	Friend gbStaffMode As Boolean

    '内訳書対象EXCELファイル名
    Friend gsXlsFileNames() As String
    Friend gsXlsFileNameOriginal As String
	
	Friend gclsXls As ClassXls
	Friend gclsDbWork As New ClassHandleDatabase

	Friend gfrmParent As System.Windows.Forms.Form
	
	Friend gbDebugMultiBookAutoSelect As Boolean

    Friend Const glBODYDELIMITER_NONE As Integer = 0
    Friend Const glBODYDELIMITER_HEADTOP As Integer = 1
    Friend Const glBODYDELIMITER_HEADEND As Integer = 2
    Friend Const glUNDEFINEERRNO As Integer = 999
	
	''' <summary>
	''' Gives the second index of gsDefList; eEnd is the upper bound used when sizing it, and index
	''' 0 (eNone) is never filled.
	''' </summary>
	Friend Enum genumDefListCol
		eNone = 0
		eFolderId
		eFolderName
		eFileId
		eFileName
		eFileNaiyou
		eEnd
	End Enum
	
	Friend Enum genumHelpContextID
		IDH_TABXls = 120
	End Enum
	
	
    ''' <summary>
    ''' The numeric values are written straight into ReportId in SQL, and SetMdbStreamHeadUpperStand
    ''' walks them from eOther (11) down to eInfo (1), so reordering members changes both the stored
    ''' IDs and which report wins.
    ''' </summary>
    Friend Enum genumReport
        eNone = 0
        eInfo
        eCover
        eKutiwake
        eUtiwake
        eMeisai
        eDaika1
        eDaika2
        eDaika3
        eDaika4
        eDaika5
        eOther
        eEnd
    End Enum


    ''' <summary>
    ''' eReportColNone/eReportColEnd and eTableColNone/eTableColEnd bracket two groups of columns;
    ''' these markers and eColEnd are given no name in InitColName.
    ''' </summary>
    Friend Enum genumCol
        eNone
        eReportColNone

        eDocumentName
        eIsReport
        eIsReportNext
        eAreaS

        eBasePointCntMax
        eBasePointStart
        eBasePointEnd
        eBasePageCon
        eRowHeight
        eRowAnalyzeHLineX
        eRowAnalyzeHLineHoseiY


        eUserCodeFormat
        eUpperStand
        eSpecial
        eReportColEnd

        eTableColNone

        eMusi
        eBodyDelimiter
        eLevel0
        eLevel1
        eLevel2
        eLevel3

        eName
        eStand
        eUnit
        eQuant1
        eQuant2
        ePrice1
        ePrice2
        eTotal1
        eTotal2

        eUserCode
        eUserCodeType
        eOutline1
        eKanriCode

        eTemp1
        eTemp2
        eTemp3
        eTableColEnd


        eColEnd

    End Enum

    Friend gsDefList(,) As String

	''' <summary>
	''' Each entry is "folder id;folder name;file id;file name;contents". Every entry ends with
	''' vbCrLf, so Split yields one extra trailing element and gsDefList gets one more row than
	''' there are entries, e.g. 13 built-in entries give rows 0 to 13 with the last row blank.
	''' </summary>
	Friend Sub InitDefList()
        ' Any error, including a missing or unreadable settings file, is skipped and the list
        ' keeps whatever was built so far.
        On Error Resume Next

        Dim lsDefList As String
        lsDefList = ""
        lsDefList = lsDefList & ("902;青森県;0009;青森県 土木関連;工事数量総括表(本工事費工事数量総括表)") & vbCrLf
        lsDefList = lsDefList & ("908;茨城県;2191;牛久市 土木関連;設計書(本工事費内訳書)") & vbCrLf
        lsDefList = lsDefList & ("917;石川県;0001;石川県 土木関連;工事実施設計書(本工事費内訳表)") & vbCrLf
        lsDefList = lsDefList & ("927;大阪府;0009;大阪府 土木関連;金抜設計書") & vbCrLf
        lsDefList = lsDefList & ("927;大阪府;1401;堺市 土木関連;設計書(内訳書) パターン１") & vbCrLf
        lsDefList = lsDefList & ("927;大阪府;1402;堺市 土木関連;設計書(内訳書) パターン２") & vbCrLf
        lsDefList = lsDefList & ("927;大阪府;1403;堺市 土木関連;設計書(内訳書) パターン３（共通を代価として取得）") & vbCrLf
        lsDefList = lsDefList & ("927;大阪府;1404;堺市 土木関連;設計書(内訳書) パターン３（共通を単価として取得）") & vbCrLf
        lsDefList = lsDefList & ("927;大阪府;1405;堺市 土木関連;設計書(金抜き設計書)") & vbCrLf
        lsDefList = lsDefList & ("933;岡山県;0001;岡山県 土木関連;設計図書(工事内訳表)") & vbCrLf
        lsDefList = lsDefList & ("940;福岡県;0001;福岡県 土木関連;金抜設計書(本工事費内訳表)") & vbCrLf
        lsDefList = lsDefList & ("944;大分県;0001;大分県 土木建築部;工事費内訳書") & vbCrLf
        lsDefList = lsDefList & ("944;大分県;0002;大分県 総務部 振興局;見積参考資料(内訳書)") & vbCrLf

        Const csSection As String = "XlsDefOption"
        Const csKey As String = "XlsEtcLoad"
        Dim lsLocalSettingFile As String
        lsLocalSettingFile = GetLocalSettingFilePath(True)
        ' The extra entry is added only when the local settings file exists and its
        ' XlsDefOption/XlsEtcLoad value contains "9990001", which is the folder id 999 followed by
        ' the file id 0001 of the added entry.
        If System.IO.File.Exists(lsLocalSettingFile) Then
            Dim lsEnable As String
            lsEnable = GetXmlSettingStr(lsLocalSettingFile, csSection, csKey)
            If lsEnable.IndexOf("9990001") > -1 Then
                lsDefList = lsDefList & ("999;その他;0001;アトラス XLSファイル;本工事費表") & vbCrLf
            End If
        End If


        Dim lasDefList() As String
        lasDefList = Split(lsDefList, vbCrLf)
        ' Sized from the split result, so the trailing blank element also gets a row.
        ReDim gsDefList(UBound(lasDefList), genumDefListCol.eEnd)
        Dim lasLine() As String
        Dim i As Integer
        For i = 0 To UBound(lasDefList)
            lasLine = Split(lasDefList(i), ";")
            ' Pads short lines to five fields so indexes 0 to 4 never fail; fields absent from a
            ' line are left unset.
            ReDim Preserve lasLine(4)
            gsDefList(i, genumDefListCol.eFolderId) = lasLine(0)
            gsDefList(i, genumDefListCol.eFolderName) = lasLine(1)
            gsDefList(i, genumDefListCol.eFileId) = lasLine(2)
            gsDefList(i, genumDefListCol.eFileName) = lasLine(3)
            gsDefList(i, genumDefListCol.eFileNaiyou) = lasLine(4)
        Next
    End Sub
	
	''' <summary>
	''' Replaces gsDefList with a single entry plus the trailing blank row. The entry has only four
	''' fields, so its contents column stays unset after padding.
	''' </summary>
	Friend Sub InitDefListCsv()
        On Error Resume Next

        Dim lsDefList As String
        lsDefList = ""
        lsDefList = lsDefList & ("101;国土交通省;0013;関東地方整備局_工事数量総括表") & vbCrLf

        Dim lasDefList() As String
        lasDefList = Split(lsDefList, vbCrLf)
        ReDim gsDefList(UBound(lasDefList), genumDefListCol.eEnd)
        Dim lasLine() As String
        Dim i As Integer
        For i = 0 To UBound(lasDefList)
            lasLine = Split(lasDefList(i), ";")
            ReDim Preserve lasLine(4)
            gsDefList(i, genumDefListCol.eFolderId) = lasLine(0)
            gsDefList(i, genumDefListCol.eFolderName) = lasLine(1)
            gsDefList(i, genumDefListCol.eFileId) = lasLine(2)
            gsDefList(i, genumDefListCol.eFileName) = lasLine(3)
            gsDefList(i, genumDefListCol.eFileNaiyou) = lasLine(4)
        Next
    End Sub

    ''' <summary>
    ''' Indexed by genumCol, so it has a slot for every member up to eColEnd.
    ''' </summary>
    Friend gsColName(genumCol.eColEnd) As String
	Friend Sub InitColName()
        On Error Resume Next

        gsColName(genumCol.eNone) = ""

        gsColName(genumCol.eDocumentName) = "DOCUMENTNAME"
        gsColName(genumCol.eIsReport) = "ISREPORT"
        gsColName(genumCol.eIsReportNext) = "ISREPORTNEXT"
        gsColName(genumCol.eAreaS) = "AREAS"

        gsColName(genumCol.eBasePointCntMax) = "BASEPOINTCNTMAX"
        gsColName(genumCol.eBasePointStart) = "BASEPOINTSTART"
        gsColName(genumCol.eBasePointEnd) = "BASEPOINTEND"
        gsColName(genumCol.eBasePageCon) = "BASEPAGECON"

        gsColName(genumCol.eRowHeight) = "ROWHEIGHT"
        gsColName(genumCol.eRowAnalyzeHLineX) = "ROWANALYZEHLINEX"
        gsColName(genumCol.eRowAnalyzeHLineHoseiY) = "ROWANALYZEHLINEHOSEIY"

        gsColName(genumCol.eUserCodeFormat) = "USERCODEFORMAT"
        gsColName(genumCol.eUpperStand) = "UPPERSTAND"
        gsColName(genumCol.eSpecial) = "SPECIAL"

        gsColName(genumCol.eBodyDelimiter) = "BODYDELIMITER"

        gsColName(genumCol.eMusi) = "MUSI"

        gsColName(genumCol.eLevel0) = "LEVEL0"
        gsColName(genumCol.eLevel1) = "LEVEL1"
        gsColName(genumCol.eLevel2) = "LEVEL2"
        gsColName(genumCol.eLevel3) = "LEVEL3"
        gsColName(genumCol.eName) = "HNAME"
        gsColName(genumCol.eStand) = "HSTAND"
        gsColName(genumCol.eUnit) = "HUNIT"
        gsColName(genumCol.eQuant1) = "QUANTITY1"
        gsColName(genumCol.eQuant2) = "QUANTITY2"
        gsColName(genumCol.ePrice1) = "PRICE1"
        gsColName(genumCol.ePrice2) = "PRICE2"
        gsColName(genumCol.eTotal1) = "TOTAL1"
        gsColName(genumCol.eTotal2) = "TOTAL2"
        gsColName(genumCol.eUserCode) = "USERCODE"
        gsColName(genumCol.eUserCodeType) = "USERCODETYPE"
        gsColName(genumCol.eOutline1) = "OUTLINE1"
        gsColName(genumCol.eKanriCode) = "KANRICODE"

        gsColName(genumCol.eTemp1) = "TEMP1"
        gsColName(genumCol.eTemp2) = "TEMP2"
        gsColName(genumCol.eTemp3) = "TEMP3"
    End Sub

    ''' <summary>
    ''' Copies hName, hStand and hUnit into the header rows (LineNo 0) of eTargetReport from detail
    ''' rows with a non-null hName that share UserCode and UserCodeType. Source reports run from
    ''' eOther down to eInfo, 11 passes including the target itself, and each later pass overwrites
    ''' earlier matches, so the lowest-numbered matching report wins. For example, a header matched
    ''' by both eDaika1 (6) and eMeisai (5) ends with the eMeisai values.
    ''' </summary>
    Friend Sub SetMdbStreamHeadUpperStand(ByRef eTargetReport As genumReport)
        On Error Resume Next
        Dim clsDb As ClassHandleDatabase
        clsDb = gclsDbWork

        Dim lsSql As String
        Dim eSourceReport As genumReport
        ' Starting at eOther and stepping down makes eInfo the last pass.
        eSourceReport = genumReport.eOther
        Do
            lsSql = "" _
            & "UPDATE PdfStreamHead AS PdfTarget " _
            & "INNER JOIN PdfStreamHead AS PdfSource ON " _
            & "(PdfTarget.UserCode     = PdfSource.UserCode) AND " _
            & "   (PdfTarget.UserCodeType = PdfSource.UserCodeType) " _
            & "SET PdfTarget.hName = PdfSource.hName " _
            & ",PdfTarget.hStand = PdfSource.hStand " _
            & ",     PdfTarget.hUnit = PdfSource.hUnit " _
            & "WHERE (PdfTarget.LineNo=0)                       AND " _
            & "(PdfSource.LineNo<>0) AND Not ISNULL(PdfSource.hName) AND       " _
            & "(PdfTarget.ReportId=" & eTargetReport & ") AND " _
            & "(PdfSource.ReportId=" & eSourceReport & ");"
            clsDb.Execute(lsSql)
            ' With On Error Resume Next, a failing UPDATE does not stop the loop; the remaining
            ' reports are still processed.
            eSourceReport = eSourceReport - 1
        Loop While eSourceReport >= genumReport.eInfo

        ' Err keeps the most recent error from any pass, so at most one error is shown, after all
        ' passes.
        If Err.Number <> 0 Then
            ShowError()
        End If
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub
End Module
