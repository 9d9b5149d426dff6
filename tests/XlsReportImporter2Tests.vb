Public Class XlsReportImporter2Tests
    ' 9271405: 金抜設計書 in pages of 43 rows read from row 86. Row 2, column 2 of a page holds
    ' 第n号内訳書 or 第n号代価表; other pages list the headings.
    Const S As String = "金抜設計書"

    <Fact>
    Public Sub ImportsHeadingsStatementAndTable()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        ' Heading page (row 86): 4-row entries from row 92.
        wb.SetCell(S, 92, 0, "1") : wb.SetCell(S, 93, 6, "道路改良")
        wb.SetCell(S, 96, 1, "舗装工") : wb.SetCell(S, 97, 6, "密粒度")
        wb.SetRow(S, 99, 22, 250, Nothing, Nothing, Nothing, Nothing, Nothing, "m2")
        wb.SetCell(S, 99, 44, "工事") : wb.SetCell(S, 99, 51, "第1号内訳書")
        wb.SetCell(S, 100, 1, "区画線工") : wb.SetCell(S, 103, 22, 40) : wb.SetCell(S, 103, 28, "m")
        wb.SetCell(S, 104, 0, "＊直接工事費＊")
        ' 第1号内訳書 (row 129): 4-row entries from row 135, ended by ＊＊ in column 6.
        wb.SetCell(S, 130, 16, "舗装工") : wb.SetCell(S, 130, 33, "密粒度") : wb.SetCell(S, 131, 2, "第1号内訳書")
        wb.SetCell(S, 135, 1, "表層工") : wb.SetCell(S, 136, 2, "再生密粒度") : wb.SetCell(S, 137, 2, "t=5cm")
        wb.SetRow(S, 138, 22, 250, Nothing, Nothing, Nothing, Nothing, Nothing, "m2")
        wb.SetCell(S, 138, 51, "第1号代価表")
        wb.SetCell(S, 139, 1, "乳剤散布") : wb.SetCell(S, 140, 2, "PK-4") : wb.SetCell(S, 141, 2, "散布")
        wb.SetRow(S, 142, 22, 150, Nothing, Nothing, Nothing, Nothing, Nothing, "L")
        wb.SetCell(S, 145, 6, "＊＊合計＊＊")
        ' 第1号代価表 (row 172): 3-row entries from row 178, the per-unit row gives the unit.
        wb.SetCell(S, 173, 15, "表層工") : wb.SetCell(S, 173, 33, "再生密粒度") : wb.SetCell(S, 174, 2, "第1号代価表")
        wb.SetCell(S, 178, 1, "アスファルト混合物") : wb.SetCell(S, 179, 19, 12.5) : wb.SetCell(S, 179, 25, "t")
        wb.SetCell(S, 181, 1, "人力") : wb.SetCell(S, 182, 19, 0.5) : wb.SetCell(S, 182, 25, "人")
        wb.SetCell(S, 185, 1, "＊＊単位当り＊＊") : wb.SetCell(S, 185, 25, "m2")
        wb.Save(host.FilePath("kanenuki.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("kanenuki.xlsx"), "9271405.def"))

        Assert.Equal({"4/1/1/1|", "4/1/1/2|舗装工", "4/1/1/3|区画線工", "5/1/2/0|舗装工", "5/1/2/1|表層工",
                      "5/1/2/2|乳剤散布", "6/1/3/0|表層工", "6/1/3/1|アスファルト混合物", "6/1/3/2|人力"}, host.Names())
        Dim dt = host.Rows()
        ' A heading without a name folds its remark into the number.
        Assert.Equal({"1 道路改良", "式", 1.0}, {dt.Rows(0)("LEVEL3"), dt.Rows(0)("HUNIT"), dt.Rows(0)("QUANTITY1")})
        Dim r = dt.Rows(1)
        Assert.Equal({"密粒度", "m2", 250.0, "工事", 1L, 5L}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("OUTLINE1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({"m", 40.0, 0L}, {dt.Rows(2)("HUNIT"), dt.Rows(2)("QUANTITY1"), dt.Rows(2)("USERCODETYPE")})
        r = dt.Rows(3)
        Assert.Equal({"密粒度", "式", 1.0, 1L, 5L}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        r = dt.Rows(4)
        Assert.Equal({"再生密粒度" & vbCrLf & "t=5cm", "m2", 250.0, 1L, 6L}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        ' Without a reference the remark is one line.
        Assert.Equal({"PK-4 散布", "L", 150.0}, {dt.Rows(5)("HSTAND"), dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1")})
        r = dt.Rows(6)
        Assert.Equal({"再生密粒度", "m2", 1.0, 1L, 6L}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({"t", 12.5}, {dt.Rows(7)("HUNIT"), dt.Rows(7)("QUANTITY1")})
        Assert.Equal({"人", 0.5}, {dt.Rows(8)("HUNIT"), dt.Rows(8)("QUANTITY1")})
        Assert.Empty(host.Messages)
    End Sub

    ' A page with an empty heading cell continues the table before it: its lines go on, and a
    ' total on that page gives the table's quantity and unit.
    <Fact>
    Public Sub ContinuesATableOnTheNextPage()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetCell(S, 87, 15, "土工") : wb.SetCell(S, 88, 2, "第2号代価表")
        wb.SetCell(S, 92, 1, "掘削") : wb.SetCell(S, 93, 19, 10) : wb.SetCell(S, 93, 25, "m3")
        wb.SetCell(S, 135, 1, "運搬") : wb.SetCell(S, 136, 19, 5) : wb.SetCell(S, 136, 25, "m3")
        wb.SetCell(S, 139, 1, "＊＊＊合計＊＊＊") : wb.SetCell(S, 139, 19, 20) : wb.SetCell(S, 139, 25, "m3")
        wb.Save(host.FilePath("daika.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("daika.xlsx"), "9271405.def"))

        ' The first page has 12 entries, so the second page starts at line 13.
        Assert.Equal({"6/1/1/0|土工", "6/1/1/1|掘削", "6/1/2/13|運搬"}, host.Names())
        Dim r = host.Rows().Rows(0)
        Assert.Equal({"m3", 20.0, 2L, 6L}, {r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Empty(host.Messages)
    End Sub
End Class
