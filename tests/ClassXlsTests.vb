Imports System.IO

' ClassXls's own checks, through the class as the host calls it.
Public Class ClassXlsTests
    ''' <summary>
    ''' Writes one cell of multi-line text on the 工事数量総括表 sheet and returns the path, so every call
    ''' overwrites the same book.xlsx.
    ''' </summary>
    Friend Shared Function SmallBook(ByVal host As TestHost) As String
        Dim wb As New TestWorkbook
        wb.SetRow("工事数量総括表", 3, 0, "道路改良工事" & vbLf & vbLf & vbLf & "ﾚﾍﾞﾙ 1")
        wb.Save(host.FilePath("book.xlsx"))
        Return host.FilePath("book.xlsx")
    End Function

    <Fact>
    Public Sub ProgressReportsTheFourSteps()
        Dim host As New TestHost
        host.Import(SmallBook(host), "9020009")
        ' Each entry is step/total followed by the value reported with it, in the order the four
        ' steps happen.
        Assert.Equal({"1/4 0", "2/4 10", "3/4 10", "4/4 100"}, host.Progress)
    End Sub

    <Fact>
    Public Sub AnImportReplacesTheRowsOfTheLastOne()
        Dim host As New TestHost
        host.Import(SmallBook(host), "9020009")
        host.Import(SmallBook(host), "9020009")
        Assert.Equal({"4/1/1/1|"}, host.Names())
        ' After two imports of the same book, only one set of rows remains, not two.
        Assert.Equal(1, host.Rows("LineNo=-1").Rows.Count)
    End Sub

    <Fact>
    Public Sub AnUnknownLayoutIdShowsAnErrorAndReturns999()
        Dim host As New TestHost
        Assert.Equal(999, host.Import(SmallBook(host), "1234567.def"))
        Assert.Single(host.Messages)
        ' An unknown id returns 999 rather than 0 and reads nothing; the filter 1=1 selects every
        ' row.
        Assert.Empty(host.Rows("1=1").Rows)
    End Sub

    <Fact>
    Public Sub AShortLayoutPathShowsNoLayoutAndCancels()
        Dim host As New TestHost
        Assert.Equal(0, host.Import(SmallBook(host), "902"))
        Assert.Equal({"書式ファイルが存在しません"}, host.Messages)
        ' Unlike a workbook that matches no layout, a layout path this short leaves Cancel set.
        Assert.True(host.Xls.Cancel)
    End Sub

    <Fact>
    Public Sub AWorkbookThatMatchesNothingSaysSo()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetRow("別のシート", 0, 0, "何か")
        wb.Save(host.FilePath("other.xlsx"))
        Assert.Equal(0, host.Import(host.FilePath("other.xlsx"), "9020009"))
        Assert.Contains("一致しなかった", Assert.Single(host.Messages))
        ' A book with no matching sheet ends with 0 and leaves Cancel false.
        Assert.False(host.Xls.Cancel)
    End Sub

    <Fact>
    Public Sub AFileThatIsNoWorkbookShowsTheOpenError()
        Dim host As New TestHost
        File.WriteAllText(host.FilePath("broken.xlsx"), "not a workbook")
        host.Import(host.FilePath("broken.xlsx"), "9020009")
        ' A file that is not a workbook reports the open failure first, then the same no-match
        ' message as a book that matches nothing.
        Assert.StartsWith("エクセル変換の初期化に失敗しました。", host.Messages(0))
        Assert.Contains("一致しなかった", host.Messages(1))
    End Sub
End Class
