Public Class BreakdownSheetImporterTests
    ' 9440002: 大分県 振興局 見積参考資料(内訳書). Rows after the 工事区分・工種・種別 header; the level
    ' comes from the full-width indent and circled marker in column 1; from 間接工事費 the import
    ' jumps to the next 【 row, which starts a new page and a second book (BodyDelimiter 1); the
    ' workbook's .ini keeps both books, as the host's auto-select does.
    Private Shared Function Fields(ByVal r As DataRow) As String
        Return String.Join("|", {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE"), r("BODYDELIMITER")})
    End Function

    <Fact>
    Public Sub ImportsLevelsAndJumpsToTheNextPage()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const S As String = "内訳書"
        wb.SetCell(S, 0, 1, "見積参考資料")
        wb.SetRow(S, 1, 1, "工事区分・工種・種別", "規格", "数量", "単位")
        wb.SetCell(S, 2, 1, "・・・・直接工事費")
        wb.SetCell(S, 3, 1, "　　　　①道路改良")
        wb.SetCell(S, 4, 1, "　　　　　②土工")
        wb.SetCell(S, 5, 1, "　　　　　　③掘削工")
        wb.SetRow(S, 6, 1, "　　　　　　　　掘削", "土砂", 120.5, "m3")
        wb.SetRow(S, 7, 1, "　　　　　　　　残土処理", Nothing, 50, "m3")
        wb.SetCell(S, 8, 1, "・・・・間接工事費")
        wb.SetCell(S, 9, 1, "　　　　①共通仮設費")
        wb.SetCell(S, 10, 1, "【その２】")
        wb.SetCell(S, 11, 1, "　　　　①舗装")
        wb.SetCell(S, 12, 1, "　　　　①最終行は読まない")
        wb.Save(host.FilePath("mitsumori.xlsx"))
        IO.File.WriteAllLines(host.FilePath("mitsumori.ini"), {"[MultiBook]", "AutoStart=TRUE", "Checked=内訳表 - 1つ目;内訳表 - 2つ目"})

        Assert.Equal(0, host.Import(host.FilePath("mitsumori.xlsx"), "9440002.def", 1))

        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|", "4/1/1/4|", "4/1/1/5|掘削", "4/1/1/6|残土処理", "4/1/2/7|"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"・・・・直接工事費", "①道路改良", "②土工", "③掘削工", "①舗装"},
                     {dt.Rows(0)("LEVEL0"), dt.Rows(1)("LEVEL1"), dt.Rows(2)("LEVEL2"), dt.Rows(3)("LEVEL3"), dt.Rows(6)("LEVEL1")})
        Assert.Equal("|式|1|0|0|0", Fields(dt.Rows(3)))
        ' Detail rows are numbered 1, 2, … as UserCode of kind 6.
        Assert.Equal("土砂|m3|120.5|1|6|0", Fields(dt.Rows(4)))
        Assert.Equal("|m3|50|2|6|0", Fields(dt.Rows(5)))
        Assert.Equal("|式|1|0|0|1", Fields(dt.Rows(6)))
        Assert.Empty(host.Messages)
        Assert.Empty(host.Dialogs)
    End Sub
End Class
