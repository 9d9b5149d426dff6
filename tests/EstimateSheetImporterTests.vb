Public Class EstimateSheetImporterTests
    ' 9270009: 金抜設計書, pages of 43 rows. A 内訳 page (＊＊本工事費＊＊) holds 4-row entries with the
    ' level in column 0; a 代価表 page (第n号代価表 in row 2, column 2) holds 3-row entries.
    Const S As String = "金抜設計書"

    <Fact>
    Public Sub ImportsBreakdownAndReferencedTable()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetRow(S, 2, 0, Nothing, "＊＊本工事費＊＊")
        wb.SetRow(S, 6, 0, 1, "道路改良工事")
        wb.SetRow(S, 10, 0, 4, Nothing, Nothing, Nothing, "舗装工")
        wb.SetCell(S, 12, 56, "(4)")
        wb.SetCell(S, 13, 22, 10)
        wb.SetRow(S, 14, 0, 6) : wb.SetCell(S, 14, 6, "表層工")
        wb.SetCell(S, 15, 6, "再生密粒度") : wb.SetCell(S, 16, 6, "t=5cm")
        wb.SetRow(S, 17, 22, 3, Nothing, Nothing, Nothing, Nothing, Nothing, "m2")
        wb.SetCell(S, 17, 51, "第1号代価表")
        wb.SetRow(S, 18, 0, 6) : wb.SetCell(S, 18, 6, "区画線工")
        wb.SetRow(S, 21, 22, 2, Nothing, Nothing, Nothing, Nothing, Nothing, "m")
        wb.SetCell(S, 21, 51, "第A-2号代価表")
        wb.SetCell(S, 22, 0, "＊直接工事費＊")
        ' 第1号代価表 on the second page: items at rows 49 and 52, per-unit row in the entry at 55.
        wb.SetCell(S, 44, 15, "表層工") : wb.SetCell(S, 44, 33, "再生密粒度")
        wb.SetCell(S, 45, 2, "第1号代価表") : wb.SetCell(S, 45, 33, "t=5cm")
        wb.SetCell(S, 49, 1, "アスファルト混合物")
        wb.SetCell(S, 50, 2, "密粒度13") : wb.SetCell(S, 50, 19, 12.5) : wb.SetCell(S, 50, 25, "t")
        wb.SetCell(S, 51, 2, "新材") : wb.SetCell(S, 51, 44, "備考")
        wb.SetCell(S, 52, 1, "人力") : wb.SetCell(S, 53, 19, 0.5) : wb.SetCell(S, 53, 25, "人")
        wb.SetCell(S, 56, 1, "＊＊単位当り＊＊") : wb.SetCell(S, 56, 19, 100) : wb.SetCell(S, 56, 25, "m2")
        wb.Save(host.FilePath("kanenuki.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("kanenuki.xlsx"), "9270009.def"))

        Assert.Equal({"4/0/1/1|", "4/0/1/2|", "4/0/1/3|表層工", "4/0/1/4|区画線工",
                      "6/1/2/0|表層工", "6/1/2/1|アスファルト混合物", "6/1/2/2|人力"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"道路改良工事", "式", 1.0}, {dt.Rows(0)("LEVEL0"), dt.Rows(0)("HUNIT"), dt.Rows(0)("QUANTITY1")})
        Assert.Equal({"舗装工", "式"}, {dt.Rows(1)("LEVEL3"), dt.Rows(1)("HUNIT")})
        ' Details are scaled by 10 / (4): 3 gives 7.5 and 2 gives 5.
        Dim r = dt.Rows(2)
        Assert.Equal({"再生密粒度" & vbCrLf & "t=5cm", "m2", 7.5}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1")})
        Assert.Equal({1L, 6L}, {r("USERCODE"), r("USERCODETYPE")})
        ' 第A-2号 counts A as 100 in the thousands place: 100002.
        Assert.Equal({"m", 5.0, 100002L, 6L}, {dt.Rows(3)("HUNIT"), dt.Rows(3)("QUANTITY1"), dt.Rows(3)("USERCODE"), dt.Rows(3)("USERCODETYPE")})
        r = dt.Rows(4)
        Assert.Equal({"再生密粒度" & vbCrLf & "t=5cm", "m2", 100.0}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1")})
        Assert.Equal({1L, 6L}, {r("USERCODE"), r("USERCODETYPE")})
        r = dt.Rows(5)
        Assert.Equal({"密粒度13" & vbCrLf & "新材", "t", 12.5, "備考"}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("OUTLINE1")})
        Assert.Equal({"人", 0.5}, {dt.Rows(6)("HUNIT"), dt.Rows(6)("QUANTITY1")})
        Assert.Empty(host.Messages)
    End Sub

    ' A table page that repeats the number continues the table; a total wins over the per-unit
    ' row, and a table with neither counts as 1 式.
    <Fact>
    Public Sub ContinuesTablesAndPrefersTheTotal()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetCell(S, 1, 15, "土工") : wb.SetCell(S, 2, 2, "第1号代価表")
        wb.SetCell(S, 6, 1, "掘削") : wb.SetCell(S, 7, 19, 10) : wb.SetCell(S, 7, 25, "m3")
        wb.SetCell(S, 9, 1, "運搬") : wb.SetCell(S, 10, 19, 5) : wb.SetCell(S, 10, 25, "m3")
        wb.SetCell(S, 39, 1, "床掘") : wb.SetCell(S, 40, 19, 4) : wb.SetCell(S, 40, 25, "m3")
        wb.SetCell(S, 45, 2, "第1号代価表")
        wb.SetCell(S, 49, 1, "整地") : wb.SetCell(S, 50, 19, 3) : wb.SetCell(S, 50, 25, "m2")
        wb.SetCell(S, 53, 1, "＊＊＊合計＊＊＊")
        wb.SetCell(S, 87, 15, "舗装") : wb.SetCell(S, 88, 2, "第2号代価表")
        wb.SetCell(S, 92, 1, "砕石") : wb.SetCell(S, 93, 19, 2) : wb.SetCell(S, 93, 25, "m3")
        wb.SetCell(S, 96, 1, "＊＊＊合計＊＊＊") : wb.SetCell(S, 96, 19, 20) : wb.SetCell(S, 96, 25, "m2")
        wb.SetCell(S, 99, 1, "＊＊単位当り＊＊") : wb.SetCell(S, 99, 19, 1) : wb.SetCell(S, 99, 25, "m2")
        wb.Save(host.FilePath("daika.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("daika.xlsx"), "9270009.def"))

        ' A table page has 12 entries (rows 6 to 41), so the continued table goes on at line 13.
        Assert.Equal({"6/1/2/0|土工", "6/1/2/1|掘削", "6/1/2/2|運搬", "6/1/2/12|床掘", "6/1/3/13|整地", "6/2/4/0|舗装", "6/2/4/1|砕石"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"式", 1.0, 1L}, {dt.Rows(0)("HUNIT"), dt.Rows(0)("QUANTITY1"), dt.Rows(0)("USERCODE")})
        Assert.Equal({"m2", 3.0}, {dt.Rows(4)("HUNIT"), dt.Rows(4)("QUANTITY1")})
        Assert.Equal({"m2", 20.0, 2L, 6L}, {dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1"), dt.Rows(5)("USERCODE"), dt.Rows(5)("USERCODETYPE")})
        Assert.Empty(host.Messages)
    End Sub
End Class
