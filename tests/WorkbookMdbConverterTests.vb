Public Class WorkbookMdbConverterTests
    ' 堺市 パターン３: sheet 本工事 (items every 4 rows from row 5, ends at 直接工事費計), 内訳書 and 単価表
    ' sheets by the title in cell (3, 6): "第n号 name" in column 0, then items every 4 rows from
    ' row 10 (name 0, spec 1, quantity 2, unit 3, reference 6, remark and (夜間) in the row above).
    Private Shared Function Book(ByVal host As TestHost) As String
        Dim wb As New TestWorkbook
        wb.SetRow("本工事", 5, 1, "道路改良工", Nothing, "L=100m", 1, "式", Nothing, Nothing, "第1号内訳書")
        wb.SetCell("本工事", 8, 8, "参考")
        wb.SetRow("本工事", 9, 2, "仮設工", Nothing, 1, "式")
        wb.SetCell("本工事", 13, 1, "直接工事費計")
        Const U As String = "内訳書"
        wb.SetCell(U, 3, 0, "第1号 道路改良") : wb.SetCell(U, 3, 6, "内訳書") : wb.SetCell(U, 5, 1, "工事区間A")
        wb.SetRow(U, 10, 0, "舗装工", "t=5cm", 250, "m2", Nothing, Nothing, "第1号単価表")
        wb.SetCell(U, 13, 2, "(夜間)") : wb.SetCell(U, 13, 6, "夜間施工")
        wb.SetRow(U, 14, 0, "交通誘導員", "交代要員", 10, "人日", Nothing, Nothing, "共通第3-2号")
        wb.SetCell(U, 18, 0, "計")
        Const T As String = "単価表"
        wb.SetCell(T, 3, 0, "第1号 アスファルト舗装") : wb.SetCell(T, 3, 6, "単価表")
        wb.SetRow(T, 4, 5, 1, "100m2当り") : wb.SetCell(T, 5, 1, "表層")
        wb.SetRow(T, 10, 0, "アスファルト混合物", "密粒度13", 12.5, "t")
        wb.SetRow(T, 14, 0, "普通作業員", Nothing, 0.5, "人")
        wb.SetCell(T, 18, 0, "諸雑費")
        wb.Save(host.FilePath("sakai3.xlsx"))
        Return host.FilePath("sakai3.xlsx")
    End Function

    ' 9271403: 内訳書 to ReportId 5, 単価表 to 6; after the import each head row (LineNo 0) holds the
    ' name, spec and unit of the line that refers to it (SetMdbStreamHeadUpperStand).
    <Fact>
    Public Sub ImportsSheetsAndFillsHeadRowsFromReferringLines()
        Dim host As New TestHost
        Assert.Equal(0, host.Import(Book(host), "9271403.def"))

        Assert.Equal({"4/1/1/1|道路改良工", "4/1/1/2|仮設工", "5/1/2/0|道路改良工", "5/1/2/1|舗装工", "5/1/2/2|交通誘導員",
                      "6/1/2/0|舗装工", "6/1/2/1|アスファルト混合物", "6/1/2/2|普通作業員"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"道路改良工", "L=100m", "式", 1.0, 1L, 5L}, {dt.Rows(0)("LEVEL3"), dt.Rows(0)("HSTAND"), dt.Rows(0)("HUNIT"), dt.Rows(0)("QUANTITY1"), dt.Rows(0)("USERCODE"), dt.Rows(0)("USERCODETYPE")})
        Assert.Equal({"式", "参考", 0L}, {dt.Rows(1)("HUNIT"), dt.Rows(1)("OUTLINE1"), dt.Rows(1)("USERCODETYPE")})
        Assert.Equal({"L=100m", "式", 1.0, 1L, 5L}, {dt.Rows(2)("HSTAND"), dt.Rows(2)("HUNIT"), dt.Rows(2)("QUANTITY1"), dt.Rows(2)("USERCODE"), dt.Rows(2)("USERCODETYPE")})
        Assert.Equal({"t=5cm", "m2", 250.0, 1L, 6L}, {dt.Rows(3)("HSTAND"), dt.Rows(3)("HUNIT"), dt.Rows(3)("QUANTITY1"), dt.Rows(3)("USERCODE"), dt.Rows(3)("USERCODETYPE")})
        ' The 単価表 head had 第1号 アスファルト舗装 / 表層 / 100m2 of its own.
        Assert.Equal({"t=5cm", "m2", 1.0, 1L, 6L}, {dt.Rows(5)("HSTAND"), dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1"), dt.Rows(5)("USERCODE"), dt.Rows(5)("USERCODETYPE")})
        Assert.Equal({"密粒度13", "t", 12.5}, {dt.Rows(6)("HSTAND"), dt.Rows(6)("HUNIT"), dt.Rows(6)("QUANTITY1")})
        Assert.Equal({"人", 0.5}, {dt.Rows(7)("HUNIT"), dt.Rows(7)("QUANTITY1")})
        For Each h As DataRow In host.Rows("LineNo=0").Rows
            Dim src = host.Rows("LineNo>0 AND UserCode=" & h("USERCODE") & " AND UserCodeType=" & h("USERCODETYPE")).Rows(0)
            Assert.Equal({src("HNAME"), src("HSTAND"), src("HUNIT")}, {h("HNAME"), h("HSTAND"), h("HUNIT")})
        Next
        Assert.Empty(host.Messages)
    End Sub

    ' The same book under 9271403 and 9271404: only the 共通第n号 line differs. 9271403 stores it as
    ' a reference of type 7 ("共通第3-2号" → 1, 32, and 1 for (夜間)) with the text as remark;
    ' 9271404 appends the text to the spec, keeps codes 0 and takes the remark from the row above.
    <Fact>
    Public Sub StoresCommonReferenceAsPriceTableOrAsText()
        Dim host3 As New TestHost, host4 As New TestHost
        Assert.Equal(0, host3.Import(Book(host3), "9271403.def"))
        Assert.Equal(0, host4.Import(Book(host4), "9271404.def"))

        Assert.Equal(host3.Names(), host4.Names())
        Dim r3 = host3.Rows("ReportId=5 AND LineNo=2").Rows(0)
        Dim r4 = host4.Rows("ReportId=5 AND LineNo=2").Rows(0)
        Assert.Equal({"交代要員 (夜間)", 1321L, 7L, "共通第3-2号"}, {r3("HSTAND"), r3("USERCODE"), r3("USERCODETYPE"), r3("OUTLINE1")})
        Assert.Equal({"交代要員 (夜間) 共通第3-2号", 0L, 0L, "夜間施工"}, {r4("HSTAND"), r4("USERCODE"), r4("USERCODETYPE"), r4("OUTLINE1")})
        Assert.Equal({"人日", 10.0}, {r4("HUNIT"), r4("QUANTITY1")})
        Assert.Empty(host3.Messages)
        Assert.Empty(host4.Messages)
    End Sub
End Class
