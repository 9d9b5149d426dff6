Public Class ExcelReportImporterTests
    ' 9271401: 堺市 設計書(内訳書) パターン１. Sheet 費目 in two-row pairs from row 2; 内訳書 and 代価表
    ' sheets by the title in column 9, a 6-row title block, then two-row items; 内訳書 goes to
    ' ReportId 6, 代価表 to 7.
    <Fact>
    Public Sub ImportsCostSheetBreakdownAndPriceTable()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        ' 費目: name 1, spec 2 on both rows; unit 3, quantity 5 and reference 12 on the lower row;
        ' 共通仮設費 ends it. ㎥ is read as m3.
        wb.SetRow("費目", 2, 1, "道路改良工", "L=100m")
        wb.SetRow("費目", 3, 3, "式", Nothing, 1) : wb.SetCell("費目", 3, 12, "第1号内訳書参照")
        wb.SetRow("費目", 4, 1, "盛土工")
        wb.SetRow("費目", 5, 2, "路体", ChrW(&H33A5), Nothing, 1200) : wb.SetCell("費目", 5, 12, "第1-2号代価表参照")
        wb.SetRow("費目", 6, 1, "共通仮設費")
        wb.SetRow("費目", 8, 1, "読まれない")
        wb.SetRow("費目", 11, 3, "式")
        Const U As String = "内訳書"
        wb.SetRow(U, 1, 2, 1) : wb.SetCell(U, 1, 9, "内 訳 書")
        wb.SetCell(U, 3, 4, "道路改良")
        wb.SetRow(U, 4, 21, 1, "式")
        wb.SetCell(U, 8, 4, "種     別  ･  細     別")
        ' Items: name 4 and spec 8 on both rows, quantity 13 and remark 20 on the upper row, unit 11
        ' and reference 20 on the lower row.
        wb.SetCell(U, 9, 4, "舗装工") : wb.SetCell(U, 9, 8, "t=5cm") : wb.SetCell(U, 9, 13, 250)
        wb.SetCell(U, 10, 11, "m2") : wb.SetCell(U, 10, 20, "第1号代価表参照")
        wb.SetCell(U, 11, 4, "区画線工") : wb.SetCell(U, 11, 13, 120) : wb.SetCell(U, 11, 20, "白線")
        wb.SetCell(U, 12, 4, "実線") : wb.SetCell(U, 12, 8, "W=15cm") : wb.SetCell(U, 12, 11, "m")
        Const D As String = "代価表"
        wb.SetRow(D, 1, 2, 1) : wb.SetCell(D, 1, 9, "代価表")
        wb.SetCell(D, 2, 4, "舗装工") : wb.SetCell(D, 3, 4, "表層")
        wb.SetRow(D, 4, 21, 100, "m2")
        ' Items: name 4 and sub-name 6 on the lower row, otherwise as in 内訳書; 諸雑費 is the table's
        ' last line.
        wb.SetCell(D, 7, 8, "13mm") : wb.SetCell(D, 7, 13, 12.5)
        wb.SetRow(D, 8, 4, "アスファルト混合物", Nothing, "密粒度") : wb.SetCell(D, 8, 11, "t")
        wb.SetCell(D, 9, 13, 43)
        wb.SetCell(D, 10, 4, "乳剤") : wb.SetCell(D, 10, 11, "L")
        wb.SetCell(D, 12, 4, "諸雑費")
        wb.Save(host.FilePath("sakai1.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("sakai1.xlsx"), "9271401.def"))

        ' The head rows take name, spec and unit of the line that refers to them.
        Assert.Equal({"4/1/1/1|道路改良工", "4/1/1/2|盛土工", "6/1/2/0|道路改良工", "6/1/2/1|舗装工", "6/1/2/2|区画線工 実線",
                      "7/1/2/0|舗装工", "7/1/2/1|アスファルト混合物 密粒度", "7/1/2/2|乳剤", "7/1/2/3|諸雑費"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"L=100m", "式", 1.0, 1L, 6L}, {dt.Rows(0)("HSTAND"), dt.Rows(0)("HUNIT"), dt.Rows(0)("QUANTITY1"), dt.Rows(0)("USERCODE"), dt.Rows(0)("USERCODETYPE")})
        ' 第1-2号代価表 is coded 1*1000+2, as the 代価表 titles are.
        Assert.Equal({"路体", "m3", 1200.0, 1002L, 7L}, {dt.Rows(1)("HSTAND"), dt.Rows(1)("HUNIT"), dt.Rows(1)("QUANTITY1"), dt.Rows(1)("USERCODE"), dt.Rows(1)("USERCODETYPE")})
        Assert.Equal({"L=100m", "式", 1L, 6L}, {dt.Rows(2)("HSTAND"), dt.Rows(2)("HUNIT"), dt.Rows(2)("USERCODE"), dt.Rows(2)("USERCODETYPE")})
        Assert.Equal({"t=5cm", "m2", 250.0, 1L, 7L}, {dt.Rows(3)("HSTAND"), dt.Rows(3)("HUNIT"), dt.Rows(3)("QUANTITY1"), dt.Rows(3)("USERCODE"), dt.Rows(3)("USERCODETYPE")})
        Assert.Equal({"W=15cm", "m", 120.0, "白線"}, {dt.Rows(4)("HSTAND"), dt.Rows(4)("HUNIT"), dt.Rows(4)("QUANTITY1"), dt.Rows(4)("OUTLINE1")})
        Assert.Equal({"t=5cm", "m2", 100.0, 1L, 7L}, {dt.Rows(5)("HSTAND"), dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1"), dt.Rows(5)("USERCODE"), dt.Rows(5)("USERCODETYPE")})
        Assert.Equal({"13mm", "t", 12.5}, {dt.Rows(6)("HSTAND"), dt.Rows(6)("HUNIT"), dt.Rows(6)("QUANTITY1")})
        Assert.Equal({"L", 43.0}, {dt.Rows(7)("HUNIT"), dt.Rows(7)("QUANTITY1")})
        Assert.Empty(host.Messages)
    End Sub

    ' A title with the number of the page before continues that 内訳書 (next PageNo, same ReportNo,
    ' LineNo running on); another number starts the next ReportNo with its own head row.
    <Fact>
    Public Sub ContinuesBreakdownOverPagesWithTheSameNumber()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const U As String = "内訳書"
        For Each t In {Tuple.Create(1, 1, "道路改良"), Tuple.Create(12, 1, "道路改良"), Tuple.Create(22, 2, "排水工")}
            wb.SetCell(U, t.Item1, 2, t.Item2) : wb.SetCell(U, t.Item1, 9, "内訳書") : wb.SetCell(U, t.Item1 + 2, 4, t.Item3)
        Next
        wb.SetCell(U, 8, 4, "種     別  ･  細     別") : wb.SetCell(U, 19, 4, "種     別  ･  細     別")
        wb.SetCell(U, 9, 4, "舗装工") : wb.SetCell(U, 20, 4, "区画線工") : wb.SetCell(U, 28, 4, "側溝工")
        wb.SetCell(U, 29, 11, "m")
        wb.Save(host.FilePath("pages.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("pages.xlsx"), "9271401.def"))

        Assert.Equal({"6/1/2/0|道路改良", "6/1/2/1|舗装工", "6/1/3/2|区画線工", "6/2/4/0|排水工", "6/2/4/1|側溝工"}, host.Names())
        Assert.Equal({1L, 2L}, host.Rows("LineNo=0").Rows.Cast(Of DataRow).Select(Function(r) r("USERCODE")).ToArray())
        Assert.Empty(host.Messages)
    End Sub
End Class
