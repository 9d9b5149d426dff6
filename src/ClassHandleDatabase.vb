Option Strict Off
Option Explicit On
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' The work database that the host hands by its path (tables PdfStreamHead and PdfStreamTj).
''' It is an SQLite file here; the converters' Access SQL is turned into SQLite's forms before it
''' runs. Errors are raised to the caller, whose own Err checks see them.
''' </summary>
Friend Class ClassHandleDatabase
    Private msTable As String '追加先テーブル名
    Private ReadOnly mcolFields As New List(Of String) '追加する列名
    Private ReadOnly mcolValues As New List(Of Object) '追加する値

    '書式ワーク用Ｄｂパス
    Friend Property ConnectionPath() As String

    Private Function OpenConnection() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & ConnectionPath)
        cn.Open()
        Return cn
    End Function

    ' DELETE * FROM, UPDATE ... INNER JOIN ... SET and ISNULL(x) have other forms in SQLite.
    Private Function ToSqlite(ByVal sSql As String) As String
        sSql = Regex.Replace(sSql, "DELETE\s+\*\s+FROM", "DELETE FROM", RegexOptions.IgnoreCase)
        sSql = Regex.Replace(sSql, "\bISNULL\(([^()]*)\)", "($1 IS NULL)", RegexOptions.IgnoreCase)
        Dim m As Match = Regex.Match(sSql, "^\s*UPDATE\s+(\w+\s+AS\s+(\w+))\s+INNER\s+JOIN\s+(\w+\s+AS\s+\w+)\s+ON\s+(.*?)\s+SET\s+(.*?)\s+WHERE\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            sSql = "UPDATE " & m.Groups(1).Value & " SET " & Regex.Replace(m.Groups(5).Value, "\b" & m.Groups(2).Value & "\.", "") &
                " FROM " & m.Groups(3).Value & " WHERE (" & m.Groups(4).Value & ") AND " & m.Groups(6).Value
        End If
        Return sSql
    End Function

    Friend Function Execute(ByVal sSql As String) As Integer
        Using cn As SqliteConnection = OpenConnection(), cmd As New SqliteCommand(ToSqlite(sSql), cn)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Friend Function ExecuteScalarNum(ByVal sSql As String) As Decimal
        Using cn As SqliteConnection = OpenConnection(), cmd As New SqliteCommand(ToSqlite(sSql), cn)
            Return ThatsNullNum(cmd.ExecuteScalar())
        End Using
    End Function

    Friend Function DataTable(ByVal sSql As String) As DataTable
        Dim dt As New DataTable
        Using cn As SqliteConnection = OpenConnection(), da As New SqliteDataAdapter(ToSqlite(sSql), cn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Friend Sub AddNew(ByVal sTable As String)
        msTable = sTable
        mcolFields.Clear()
        mcolValues.Clear()
    End Sub

    ' A field set twice keeps the later value. An empty value is left out, so that its column keeps
    ' its default (0 for a number, else Null).
    Friend Sub AddData(ByVal sField As String, ByVal vValue As Object)
        If ThatsNull(vValue) = "" Then Exit Sub
        Dim lIdx As Integer = mcolFields.FindIndex(Function(s) String.Equals(s, sField, StringComparison.OrdinalIgnoreCase))
        If lIdx < 0 Then
            mcolFields.Add(sField)
            mcolValues.Add(vValue)
        Else
            mcolValues(lIdx) = vValue
        End If
    End Sub

    Friend Sub AddUpdate()
        Dim sNames As String = ""
        Dim sParams As String = ""
        Using cn As SqliteConnection = OpenConnection(), cmd As New SqliteCommand(cn)
            For lIdx As Integer = 0 To mcolFields.Count - 1
                sNames &= IIf(lIdx = 0, "", ",") & mcolFields(lIdx)
                sParams &= IIf(lIdx = 0, "", ",") & "@p" & lIdx
                cmd.Parameters.AddWithValue("@p" & lIdx, mcolValues(lIdx))
            Next
            cmd.CommandText = "INSERT INTO " & msTable & " (" & sNames & ") VALUES (" & sParams & ");"
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
