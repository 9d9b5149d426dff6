Public Class MainCostSheetImporterTests
    ' 9990001: その他 本工事費表. Rows from row 2; the level is the ASCII-space indent of column 2 (two
    ' spaces a level, eight for a name); nothing is written from 直接工事費計 on.
    <Fact>
    Public Sub ImportsLevelsUpToTheDirectCostTotal()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const S As String = "本工事費表"
        wb.SetCell(S, 0, 2, "本工事費表")
        wb.SetRow(S, 1, 2, "名称", "規格", "数量", "単位", "単価", "金額", "摘要")
        wb.SetCell(S, 2, 2, "本工事費")
        wb.SetCell(S, 3, 2, "  道路改良工事")
        wb.SetCell(S, 4, 2, "    土工")
        wb.SetCell(S, 5, 2, "      掘削工")
        wb.SetRow(S, 6, 2, "        掘削", "土砂", 120.5, "m3", 1500, Nothing, "摘要A")
        wb.SetRow(S, 8, 2, "        残土処理", Nothing, 50, "m3")
        wb.SetCell(S, 9, 2, "直接工事費計")
        wb.SetCell(S, 10, 2, "  無視")
        wb.Save(host.FilePath("honkouji.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("honkouji.xlsx"), "9990001.def"))

        ' The blank row 7 is not written but takes LineNo 6.
        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|", "4/1/1/4|", "4/1/1/5|掘削", "4/1/1/7|残土処理"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"本工事費", "道路改良工事", "土工", "掘削工"},
                     {dt.Rows(0)("LEVEL0"), dt.Rows(1)("LEVEL1"), dt.Rows(2)("LEVEL2"), dt.Rows(3)("LEVEL3")})
        Assert.Equal({1L, 0L}, {dt.Rows(0)("BODYDELIMITER"), dt.Rows(1)("BODYDELIMITER")})
        Dim r = dt.Rows(4)
        Assert.Equal({"土砂", "m3", "摘要A"}, {r("HSTAND"), r("HUNIT"), r("OUTLINE1")})
        Assert.Equal({120.5, 1500.0}, {r("QUANTITY1"), r("PRICE1")})
        Assert.Equal({0L, 0L}, {r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({50.0, 0.0}, {dt.Rows(5)("QUANTITY1"), dt.Rows(5)("PRICE1")})
        Assert.Empty(host.Messages)
    End Sub
End Class
