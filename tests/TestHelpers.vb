Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security
Imports Mono.Data.Sqlite
Imports EldeBex.LpXls2018

' The library keeps its state in module variables and shows modal dialogs: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A small .xlsx writer for the tests' workbooks (0-based rows and columns).</summary>
Public Class TestWorkbook
    ''' <summary>
    ''' Sheets are kept in the order they were first used, and that order sets the sheet order and
    ''' sheetId in Save. Rows and cells are sorted dictionaries, so Save writes them in ascending
    ''' order, as SpreadsheetML expects.
    ''' </summary>
    Private ReadOnly mcolSheets As New List(Of KeyValuePair(Of String, SortedDictionary(Of Integer, SortedDictionary(Of Integer, Object))))
    ''' <summary>
    ''' Holds the merge ranges per sheet name. Cells creates the entry together with the sheet.
    ''' </summary>
    Private ReadOnly mcolMerges As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Finds a sheet by a linear search on its exact name. On first use it appends an empty sheet
    ''' and its merge list, so calling this alone creates a sheet.
    ''' </summary>
    Public Function Cells(ByVal sSheet As String) As SortedDictionary(Of Integer, SortedDictionary(Of Integer, Object))
        For Each kv In mcolSheets
            If kv.Key = sSheet Then Return kv.Value
        Next
        Dim dic As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, Object))
        mcolSheets.Add(New KeyValuePair(Of String, SortedDictionary(Of Integer, SortedDictionary(Of Integer, Object)))(sSheet, dic))
        mcolMerges(sSheet) = New List(Of String)
        Return dic
    End Function

    ''' <summary>Sets a cell; a number is stored as a number, anything else as text.</summary>
    Public Sub SetCell(ByVal sSheet As String, ByVal lRow As Integer, ByVal lCol As Integer, ByVal vValue As Object)
        Dim dic = Cells(sSheet)
        If Not dic.ContainsKey(lRow) Then dic(lRow) = New SortedDictionary(Of Integer, Object)
        ' A later call for the same cell overwrites the earlier value.
        dic(lRow)(lCol) = vValue
    End Sub

    ''' <summary>Sets the cells of one row from column lCol on; Nothing leaves a cell empty.</summary>
    Public Sub SetRow(ByVal sSheet As String, ByVal lRow As Integer, ByVal lCol As Integer, ByVal ParamArray vValues() As Object)
        ' Called so the sheet exists even when every value is Nothing. An empty sheet is still
        ' written and keeps its place in the order.
        Cells(sSheet)
        For i As Integer = 0 To vValues.Length - 1
            ' A Nothing is skipped, so any value set earlier in that cell stays.
            If Not vValues(i) Is Nothing Then SetCell(sSheet, lRow, lCol + i, vValues(i))
        Next
    End Sub

    Public Sub Merge(ByVal sSheet As String, ByVal lRowFrom As Integer, ByVal lRowTo As Integer, ByVal lColFrom As Integer, ByVal lColTo As Integer)
        Cells(sSheet)
        mcolMerges(sSheet).Add(CellName(lRowFrom, lColFrom) & ":" & CellName(lRowTo, lColTo))
    End Sub

    ''' <summary>
    ''' Converts a column to letters in bijective base 26. For example, column 27 becomes 28: (27
    ''' Mod 26) gives B, 27 \ 26 gives 1, then 0 Mod 26 gives A, making "AB". Row 4 then gives
    ''' "AB5".
    ''' </summary>
    Private Shared Function CellName(ByVal lRow As Integer, ByVal lCol As Integer) As String
        Dim s As String = ""
        lCol += 1
        Do While lCol > 0
            s = Chr(65 + (lCol - 1) Mod 26) & s
            lCol = (lCol - 1) \ 26
        Loop
        Return s & (lRow + 1)
    End Function

    Public Sub Save(ByVal sPath As String)
        ' ZipArchiveMode.Create cannot open an existing file, so a workbook saved earlier under
        ' this path is removed first.
        If File.Exists(sPath) Then File.Delete(sPath)
        Using zip As ZipArchive = ZipFile.Open(sPath, ZipArchiveMode.Create)
            Dim sSheets As String = "", sRels As String = "", sTypes As String = ""
            For i As Integer = 1 To mcolSheets.Count
                ' Sheet i gets sheetId i, relationship rId i and part sheet i.xml. The workbook,
                ' relationships and content-type strings must stay in step.
                sSheets &= "<sheet name=""" & SecurityElement.Escape(mcolSheets(i - 1).Key) & """ sheetId=""" & i & """ r:id=""rId" & i & """/>"
                sRels &= "<Relationship Id=""rId" & i & """ Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet" & i & ".xml""/>"
                sTypes &= "<Override PartName=""/xl/worksheets/sheet" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>"
                Dim sb As New Text.StringBuilder("<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
                For Each row In mcolSheets(i - 1).Value
                    sb.Append("<row r=""" & (row.Key + 1) & """>")
                    For Each cell In row.Value
                        If TypeOf cell.Value Is String Then
                            ' Strings are written inline, so no shared-string table is needed.
                            ' xml:space="preserve" keeps leading spaces, which matters where an
                            ' indent sets a level.
                            sb.Append("<c r=""" & CellName(row.Key, cell.Key) & """ t=""inlineStr""><is><t xml:space=""preserve"">" & SecurityElement.Escape(cell.Value) & "</t></is></c>")
                        Else
                            ' Any non-string value goes into a value element formatted with the
                            ' invariant culture, so 12.5 is written as "12.5" whatever the
                            ' machine's culture.
                            sb.Append("<c r=""" & CellName(row.Key, cell.Key) & """><v>" & Convert.ToString(cell.Value, Globalization.CultureInfo.InvariantCulture) & "</v></c>")
                        End If
                    Next
                    sb.Append("</row>")
                Next
                sb.Append("</sheetData>")
                Dim colMerges = mcolMerges(mcolSheets(i - 1).Key)
                ' The mergeCells element is written after sheetData, and only when the sheet has
                ' merges.
                If colMerges.Count > 0 Then
                    sb.Append("<mergeCells count=""" & colMerges.Count & """>")
                    For Each sRef In colMerges
                        sb.Append("<mergeCell ref=""" & sRef & """/>")
                    Next
                    sb.Append("</mergeCells>")
                End If
                AddPart(zip, "xl/worksheets/sheet" & i & ".xml", sb.Append("</worksheet>").ToString())
            Next
            ' Only the minimum package parts are written: content types, root relationships, the
            ' workbook with its sheet list, and the workbook relationships. No styles part is
            ' written.
            AddPart(zip, "[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" & sTypes & "</Types>")
            AddPart(zip, "_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
            AddPart(zip, "xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets>" & sSheets & "</sheets></workbook>")
            AddPart(zip, "xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" & sRels & "</Relationships>")
        End Using
    End Sub

    Private Shared Sub AddPart(ByVal zip As ZipArchive, ByVal sName As String, ByVal sXml As String)
        ' Writes UTF-8 without a byte-order mark, matching the declaration prefixed to each part.
        Using w As New StreamWriter(zip.CreateEntry(sName).Open(), New Text.UTF8Encoding(False))
            w.Write("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & sXml)
        End Using
    End Sub
End Class

''' <summary>Does the host's part for a test: a fresh work database and folder, the class made as the
''' host makes it, answers to the dialogs and message boxes, and the rows that land.</summary>
Public Class TestHost
    Public ReadOnly Folder As String
    Public ReadOnly DbPath As String
    ''' <summary>The text of every message box shown, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The dialogs shown (their type names), in order.</summary>
    Public ReadOnly Dialogs As New List(Of String)
    ''' <summary>Answers a dialog that is not a message box; returns True once it has answered.</summary>
    Public DialogAnswer As Func(Of Form, Boolean)
    ''' <summary>The button a message box is answered with (its text), else its first button.</summary>
    Public MessageAnswer As String
    ''' <summary>
    ''' Declared WithEvents so Xls_Progress receives the Progress event.
    ''' </summary>
    Public WithEvents Xls As ClassXls
    Public ReadOnly Progress As New List(Of String)

    Public Sub New()
        ' A GUID in the name gives each host its own folder and database. Nothing here deletes
        ' them.
        Folder = Path.Combine(Path.GetTempPath(), "lpxls-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        DbPath = Path.Combine(Folder, "work.db")
        CreateDatabase(DbPath)
        ' Created through COM by ProgID, so that ProgID must be registered. The object is then
        ' used through the ClassXls type.
        Xls = CreateObject("clsXls_NET.clsXls")
    End Sub

    Public Shared Sub CreateDatabase(ByVal sPath As String)
        ' WorkDatabase.sql is read from beside the library and run in one command to build the
        ' schema.
        Dim sSql As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(ClassXls).Assembly.Location), "WorkDatabase.sql"))
        Using cn As New SqliteConnection("Data Source=" & sPath), cmd As New SqliteCommand(sSql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function FilePath(ByVal sName As String) As String
        Return Path.Combine(Folder, sName)
    End Function

    Public Function Import(ByVal sFile As String, ByVal sDefPath As String, Optional ByVal lFlg As Integer = 0) As Integer
        ' Forwards the file, this host's database, the layout definition and the flags; the last
        ' argument is Nothing.
        Return Answering(Function() Xls.XlsToMdb(sFile, DbPath, sDefPath, lFlg, Nothing))
    End Function

    Public Function ImportCsv(ByVal sFile As String, ByVal sDefPath As String) As Integer
        Return Answering(Function() Xls.CsvToMdb(sFile, DbPath, sDefPath, 0, Nothing))
    End Function

    ' Runs the call while a timer on this thread answers every modal form that opens.
    Private Function Answering(ByVal fnCall As Func(Of Integer)) As Integer
        ' colDone holds forms already handled so later ticks skip them. A form whose DialogAnswer
        ' returned False is not added and is offered again.
        Dim colDone As New HashSet(Of Form)
        ' A Windows Forms timer ticks on this thread's message loop, which keeps running while the
        ' call shows a modal form. Leaving Using disposes the timer once fnCall returns.
        Using tmr As New Timer With {.Interval = 50}
            AddHandler tmr.Tick, Sub()
                                     ' A snapshot is taken because clicking or closing a form
                                     ' changes OpenForms during the loop.
                                     For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         If colDone.Contains(frm) OrElse Not frm.Visible Then Continue For
                                         ' A form with a private instance field msgbox_text is
                                         ' treated as a message box. Its text is recorded and one
                                         ' of its buttons is clicked.
                                         Dim fText = frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                         If Not fText Is Nothing Then
                                             colDone.Add(frm)
                                             Messages.Add(fText.GetValue(frm))
                                             Dim btns As Button() = frm.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm)
                                             ' Takes the button whose text equals MessageAnswer.
                                             ' If none matches, including when MessageAnswer is
                                             ' Nothing, it takes the first non-null entry of the
                                             ' array.
                                             Dim btn = btns.FirstOrDefault(Function(b) Not b Is Nothing AndAlso b.Text = MessageAnswer)
                                             If btn Is Nothing Then btn = btns.First(Function(b) Not b Is Nothing)
                                             btn.PerformClick()
                                         ElseIf Not DialogAnswer Is Nothing Then
                                             ' The key is the type name plus the hash code. A form
                                             ' retried over many ticks is listed once, while two
                                             ' forms of the same type give two entries.
                                             If Not Dialogs.Contains(frm.GetType().Name & "#" & frm.GetHashCode()) Then Dialogs.Add(frm.GetType().Name & "#" & frm.GetHashCode())
                                             If DialogAnswer(frm) Then colDone.Add(frm)
                                         Else
                                             ' With no DialogAnswer, the dialog is recorded and
                                             ' closed without an answer.
                                             colDone.Add(frm)
                                             Dialogs.Add(frm.GetType().Name & "#" & frm.GetHashCode())
                                             frm.Close()
                                         End If
                                     Next
                                 End Sub
            tmr.Start()
            Return fnCall()
        End Using
    End Function

    Private Sub Xls_Progress(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer) Handles Xls.Progress
        ' Each event adds "message percent", for example "text 50".
        Progress.Add(sMsg & " " & lPer)
    End Sub

    ''' <summary>The rows of PdfStreamHead (LineNo above -1 unless a condition is given), in the
    ''' host example's order.</summary>
    Public Function Rows(Optional ByVal sWhere As String = "LineNo>-1") As DataTable
        Dim dt As New DataTable
        ' sWhere is placed into the SQL text as given. The ordering by ReportId, ReportNo, PageNo
        ' and LineNo gives the order that Names and the row-index assertions rely on.
        Using cn As New SqliteConnection("Data Source=" & DbPath), da As New SqliteDataAdapter("SELECT * FROM PdfStreamHead WHERE " & sWhere & " ORDER BY ReportId, ReportNo, PageNo, LineNo", cn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>Rows as "ReportId/ReportNo/PageNo/LineNo|name" for a short assertion.</summary>
    Public Function Names(Optional ByVal sWhere As String = "LineNo>-1") As String()
        ' HNAME goes through ToString, so a null name gives an empty tail, as in "4/1/1/1|".
        Return Rows(sWhere).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ReportId") & "/" & r("ReportNo") & "/" & r("PageNo") & "/" & r("LineNo") & "|" & r("HNAME").ToString())).ToArray()
    End Function
End Class
