Imports System.IO
Imports Mono.Data.Sqlite
Imports EldeBex.LpXls2018

''' <summary>
''' Does the host's part: makes the work database, creates the class as the host does, imports
''' and prints the rows of PdfStreamHead.
''' Usage: HostExample.exe [--csv] [--staff] [--apppath DIR] file workdb layoutpath|"" [flag]
''' </summary>
Module HostExample
    ''' <summary>
    ''' Declared WithEvents so that, once an object is assigned below, its Progress event reaches
    ''' mclsXls_Progress while an import runs.
    ''' </summary>
    Private WithEvents mclsXls As ClassXls

    Function Main(ByVal args() As String) As Integer
        Dim lArgs As New List(Of String)(args)
        Dim bCsv As Boolean = lArgs.Remove("--csv")
        Dim bStaff As Boolean = lArgs.Remove("--staff")
        Dim sAppPath As String = Nothing
        ' The word after --apppath is its directory; both are removed together, so --apppath must
        ' not be the last argument.
        Dim lIdx As Integer = lArgs.IndexOf("--apppath")
        If lIdx >= 0 Then
            sAppPath = lArgs(lIdx + 1)
            lArgs.RemoveRange(lIdx, 2)
        End If
        ' After the switches are taken out, the remaining arguments are file, workdb, layoutpath
        ' and an optional flag. For example, "--csv a.csv w.db "" 1" leaves four, so lFlg is 1.
        If lArgs.Count < 3 Then
            Console.Error.WriteLine("usage: HostExample.exe [--csv] [--staff] [--apppath DIR] file workdb layoutpath|"""" [flag]")
            Return 2
        End If
        Dim sDb As String = Path.GetFullPath(lArgs(1))
        ' Without a fourth argument the flag is 0; a fourth that is not numeric makes CInt throw.
        Dim lFlg As Integer = If(lArgs.Count > 3, CInt(lArgs(3)), 0)

        'ワークデータベースを作成する
        If Not File.Exists(sDb) Then
            ' The schema script is run only when the database file does not exist yet, and it is
            ' read from the program's own directory rather than the current one.
            Using cn As New SqliteConnection("Data Source=" & sDb), cmd As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WorkDatabase.sql")), cn)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' The object is created late-bound by its ProgID. StaffMode and MLAppPath are set before
        ' the import call.
        mclsXls = CreateObject("clsXls_NET.clsXls")
        If bStaff Then mclsXls.StaffMode = True
        If Not sAppPath Is Nothing Then mclsXls.MLAppPath = sAppPath
        Dim lRes As Integer
        If bCsv Then
            lRes = mclsXls.CsvToMdb(Path.GetFullPath(lArgs(0)), sDb, lArgs(2), lFlg, Nothing)
        Else
            lRes = mclsXls.XlsToMdb(Path.GetFullPath(lArgs(0)), sDb, lArgs(2), lFlg, Nothing)
        End If
        Console.WriteLine("Return" & vbTab & lRes)
        Console.WriteLine("Cancel" & vbTab & mclsXls.Cancel)

        ' The rows are printed sorted by ReportId, ReportNo, PageNo and LineNo, after a header
        ' line of column names.
        Using cn As New SqliteConnection("Data Source=" & sDb), cmd As New SqliteCommand("SELECT * FROM PdfStreamHead ORDER BY ReportId, ReportNo, PageNo, LineNo", cn)
            cn.Open()
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                Dim sCols As New List(Of String)
                For i As Integer = 0 To rd.FieldCount - 1
                    sCols.Add(rd.GetName(i))
                Next
                Console.WriteLine(String.Join(vbTab, sCols))
                Do While rd.Read()
                    Dim sValues As New List(Of String)
                    For i As Integer = 0 To rd.FieldCount - 1
                        ' Each CR is dropped and each LF is written as a literal \n, so every
                        ' record stays on one tab-separated line. For example, "a" & vbCrLf & "b"
                        ' prints as a\nb.
                        sValues.Add(Replace(Replace(rd.GetValue(i).ToString(), vbCr, ""), vbLf, "\n"))
                    Next
                    Console.WriteLine(String.Join(vbTab, sValues))
                Loop
            End Using
        End Using
        ' The exit code is 0 whatever the import returned; its code appears only on the Return
        ' line.
        Return 0
    End Function

    ''' <summary>
    ''' Each progress report becomes a Progress line, interleaved with the Return and row lines.
    ''' </summary>
    Private Sub mclsXls_Progress(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer) Handles mclsXls.Progress
        Console.WriteLine("Progress" & vbTab & sProc & vbTab & sMsg & vbTab & lPer)
    End Sub
End Module
