''' <summary>
''' Writes two workbooks whose names differ only in the bracketed suffix and imports only the (設計図書)
''' one under 9330001.def. Records come from both: ReportId 4 from its 工事内訳表 and ReportId 6 from the
''' 施工代価表 of the (見積参考資料) book. Fields flattens a stored row into one pipe-joined string, so each
''' line is checked in a single comparison.
''' </summary>
Public Class XlsImporterTests
    ' 9330001: 岡山県 設計図書(工事内訳表). The chosen "<name>(設計図書)" book holds 工事内訳表 (4-row
    ' items from row 3 up to 直接工事費); its sibling "<name>(見積参考資料)" holds 施工代価表 (40-row
    ' pages: a 3-row heading, then 3-row items up to a ＊＊ row).
    Private Shared Function Fields(ByVal r As DataRow) As String
        ' A DBNull field joins as an empty string, which is why expected values begin or end with
        ' a bare |.
        Return String.Join("|", {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE"), r("OUTLINE1")})
    End Function

    <Fact>
    Public Sub ImportsBreakdownAndPriceTablesFromSiblingBooks()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const U As String = "工事内訳表", D As String = "施工代価表"
        wb.SetCell(U, 0, 0, "工事内訳表")
        wb.SetCell(U, 3, 1, "道路改良工事")
        wb.SetCell(U, 7, 2, "舗装工")
        wb.SetCell(U, 8, 8, "車道部")
        wb.SetCell(U, 11, 8, "表層工")
        wb.SetCell(U, 12, 8, "再生密粒度")
        wb.SetCell(U, 13, 8, "t=5cm")
        ' Column 23 of the item's last row carries 施工 第1号表, which becomes USERCODE 1 with
        ' USERCODETYPE 6.
        wb.SetRow(U, 14, 18, 250, "m2", Nothing, Nothing, Nothing, "施工 第1号表")
        wb.SetCell(U, 15, 8, "区画線")
        wb.SetCell(U, 16, 8, "溶融式")
        wb.SetCell(U, 17, 8, "白")
        ' The text 1,200 is read as quantity 1200; without a reference this line keeps codes 0 and
        ' its spec lines are joined by a full-width space, not CRLF.
        wb.SetRow(U, 18, 18, "1,200", "m")
        wb.SetCell(U, 19, 0, "直接工事費")
        wb.SetCell(U, 23, 1, "無視")
        wb.Save(host.FilePath("工事(設計図書).xlsx"))
        wb = New TestWorkbook
        wb.SetRow(D, 0, 0, "表層工")
        wb.SetCell(D, 0, 22, "施工 第1号表")
        wb.SetRow(D, 1, 0, "再生密粒度")
        ' Quantity 100 in column 30 and unit m2 in column 35 of the heading's second row fill the
        ' head record.
        wb.SetRow(D, 1, 30, 100, Nothing, Nothing, Nothing, Nothing, "m2")
        wb.SetRow(D, 3, 0, "アスファルト混合物")
        wb.SetCell(D, 3, 29, "施工 第2号表")
        wb.SetRow(D, 4, 1, "再生密粒度")
        wb.SetRow(D, 4, 18, 10.5, "t")
        wb.SetRow(D, 5, 1, "13mm")
        wb.SetCell(D, 5, 23, "備考")
        wb.SetRow(D, 6, 0, "世話役")
        wb.SetRow(D, 7, 18, 0.5, "人")
        ' The ＊＊ row ends the first table, so 無視 at row 12 is not stored; the next table starts on
        ' the 40-row page at row 40, with ReportNo and PageNo 2.
        wb.SetCell(D, 10, 0, "＊＊ 計 ＊＊")
        wb.SetCell(D, 12, 0, "無視")
        wb.SetRow(D, 40, 0, "アスファルト混合物")
        wb.SetCell(D, 40, 22, "施工 第2号表")
        wb.SetRow(D, 41, 30, 1, Nothing, Nothing, Nothing, Nothing, "t")
        wb.SetRow(D, 43, 0, "合材")
        wb.SetRow(D, 44, 18, 1, "t")
        wb.Save(host.FilePath("工事(見積参考資料).xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("工事(設計図書).xlsx"), "9330001.def"))

        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|表層工", "4/1/1/4|区画線", "6/1/1/0|表層工",
                      "6/1/1/1|アスファルト混合物", "6/1/1/2|世話役", "6/2/2/0|アスファルト混合物", "6/2/2/1|合材"}, host.Names())
        Dim dt = host.Rows()
        ' A line without a name in column 8 is a lump sum; the text below it joins its level.
        Assert.Equal({"道路改良工事", "舗装工 車道部"}, {dt.Rows(0)("LEVEL0"), dt.Rows(1)("LEVEL1")})
        Assert.Equal("|式|1|0|0|", Fields(dt.Rows(1)))
        Assert.Equal("再生密粒度" & vbCrLf & "t=5cm|m2|250|1|6|", Fields(dt.Rows(2)))
        Assert.Equal("溶融式　白|m|1200|0|0|", Fields(dt.Rows(3)))
        Assert.Equal("再生密粒度|m2|100|1|6|", Fields(dt.Rows(4)))
        Assert.Equal("再生密粒度" & vbCrLf & "13mm|t|10.5|2|6|備考", Fields(dt.Rows(5)))
        Assert.Equal("|人|0.5|0|0|", Fields(dt.Rows(6)))
        Assert.Equal("|t|1|2|6|", Fields(dt.Rows(7)))
        Assert.Empty(host.Messages)
    End Sub
End Class
