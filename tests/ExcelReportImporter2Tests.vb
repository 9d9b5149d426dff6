Public Class ExcelReportImporter2Tests
    ' 9271404: 堺市 パターン３ (the layout of WorkbookMdbConverterTests). The name column on 本工事 sets
    ' the levels; a 内訳書 title with the number of the page before continues that 内訳書 on the next
    ' PageNo with LineNo running on; 計 ends a table.
    <Fact>
    Public Sub ImportsLevelsAndContinuesBreakdownOverPages()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetCell("本工事", 5, 0, "本 工 事 費")
        wb.SetCell("本工事", 9, 0, "道路改良")
        wb.SetRow("本工事", 13, 2, "舗装工", "車道", 1, "式", Nothing, Nothing, "第1号内訳書")
        wb.SetCell("本工事", 17, 1, "直接工事費計")
        Const U As String = "内訳書"
        For Each lRow In {3, 18}
            wb.SetCell(U, lRow, 0, "第1号 舗装工") : wb.SetCell(U, lRow, 6, "内訳書") : wb.SetCell(U, lRow + 2, 1, "車道部")
        Next
        wb.SetRow(U, 10, 0, "表層工", "t=5cm", 500, "m2", Nothing, Nothing, "第2号単価表")
        wb.SetRow(U, 14, 0, "区画線工", "実線 W=15cm", 120, "m")
        wb.SetRow(U, 25, 0, "交通誘導員", Nothing, 10, "人日")
        wb.SetCell(U, 29, 0, "計")
        Const T As String = "単価表"
        wb.SetCell(T, 3, 0, "第2号 表層工") : wb.SetCell(T, 3, 6, "単価表")
        wb.SetRow(T, 4, 5, 100, "m2当り") : wb.SetCell(T, 5, 1, "再生密粒度")
        wb.SetRow(T, 10, 0, "アスファルト混合物", "再生密粒度13", 6.2, "t")
        wb.SetRow(T, 14, 0, "タックコート", "PK-4", 43, "L")
        wb.SetCell(T, 18, 0, "計")
        wb.Save(host.FilePath("sakai4.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("sakai4.xlsx"), "9271404.def"))

        Assert.Equal({"4/1/1/2|道路改良", "4/1/1/3|舗装工", "5/1/2/0|舗装工", "5/1/2/1|表層工", "5/1/2/2|区画線工", "5/1/3/3|交通誘導員",
                      "6/1/2/0|表層工", "6/1/2/1|アスファルト混合物", "6/1/2/2|タックコート"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"道路改良", "道路改良"}, {dt.Rows(0)("LEVEL2"), dt.Rows(0)("LEVEL3")})
        Assert.Equal({"車道", "式", 1.0, 1L, 5L}, {dt.Rows(1)("HSTAND"), dt.Rows(1)("HUNIT"), dt.Rows(1)("QUANTITY1"), dt.Rows(1)("USERCODE"), dt.Rows(1)("USERCODETYPE")})
        ' Head rows: 式 and 1 for a 内訳書, the "n m2当り" cells for a 単価表; name, spec and unit are
        ' then those of the referring line.
        Assert.Equal({"車道", "式", 1.0, 1L, 5L}, {dt.Rows(2)("HSTAND"), dt.Rows(2)("HUNIT"), dt.Rows(2)("QUANTITY1"), dt.Rows(2)("USERCODE"), dt.Rows(2)("USERCODETYPE")})
        Assert.Equal({"t=5cm", "m2", 500.0, 2L, 6L}, {dt.Rows(3)("HSTAND"), dt.Rows(3)("HUNIT"), dt.Rows(3)("QUANTITY1"), dt.Rows(3)("USERCODE"), dt.Rows(3)("USERCODETYPE")})
        Assert.Equal({"実線 W=15cm", "m", 120.0, 0L}, {dt.Rows(4)("HSTAND"), dt.Rows(4)("HUNIT"), dt.Rows(4)("QUANTITY1"), dt.Rows(4)("USERCODETYPE")})
        Assert.Equal({"人日", 10.0}, {dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1")})
        Assert.Equal({"t=5cm", "m2", 100.0, 2L, 6L}, {dt.Rows(6)("HSTAND"), dt.Rows(6)("HUNIT"), dt.Rows(6)("QUANTITY1"), dt.Rows(6)("USERCODE"), dt.Rows(6)("USERCODETYPE")})
        Assert.Equal({"再生密粒度13", "t", 6.2}, {dt.Rows(7)("HSTAND"), dt.Rows(7)("HUNIT"), dt.Rows(7)("QUANTITY1")})
        Assert.Equal({"PK-4", "L", 43.0}, {dt.Rows(8)("HSTAND"), dt.Rows(8)("HUNIT"), dt.Rows(8)("QUANTITY1")})
        Assert.Empty(host.Messages)
    End Sub
End Class
