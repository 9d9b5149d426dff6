Public Class ExcelReportReaderTests
    ' 9271402: 堺市 設計書(内訳書) パターン２. 経費計算 holds two-row items from row 3 up to 共通仮設費;
    ' 内訳書 and 代価表 sheets hold 42-row pages with a 7-row heading, the number in row 0, column 3.
    Private Shared Function Fields(ByVal r As DataRow) As String
        Return String.Join("|", {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE"), r("OUTLINE1")})
    End Function

    <Fact>
    Public Sub ImportsCostSheetBreakdownAndPriceTable()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const K As String = "経費計算", U As String = "内訳書", D As String = "代価表1"
        wb.SetCell(K, 3, 2, "道路工")
        wb.SetRow(K, 4, 3, "車道部", "式", Nothing, 1)
        wb.SetCell(K, 4, 15, "第1号内訳書")
        wb.SetCell(K, 5, 1, "01")
        wb.SetCell(K, 7, 2, "舗装工")
        wb.SetRow(K, 8, 4, "式", Nothing, 1)
        wb.SetCell(K, 8, 15, "第1-2号代価表")
        wb.SetCell(K, 9, 2, "共 通 仮 設 費")
        wb.SetCell(K, 11, 2, "無視")
        wb.SetCell(U, 0, 3, "1")
        wb.SetCell(U, 2, 1, "道路工")
        wb.SetRow(U, 4, 18, 1, "式")
        wb.SetRow(U, 7, 3, "掘削", Nothing, "土砂")
        wb.SetRow(U, 8, 8, "m3", Nothing, 120.5)
        wb.SetRow(U, 8, 19, "1-2", Nothing, "号代価表")
        wb.SetCell(U, 9, 3, "残土処理")
        wb.SetCell(U, 9, 21, "備考")
        wb.SetRow(U, 10, 8, "m3", Nothing, 50)
        wb.SetRow(D, 0, 3, "1-2", Nothing, Nothing, Nothing, Nothing, "代価表")
        wb.SetRow(D, 1, 1, "掘削" & ChrW(&H33A5), Nothing, "バックホウ")
        wb.SetCell(D, 2, 1, "土砂")
        wb.SetRow(D, 4, 18, 100, "m3")
        wb.SetCell(D, 7, 3, "運転手")
        wb.SetRow(D, 8, 8, "人", Nothing, 2.5)
        wb.Save(host.FilePath("sekkei.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("sekkei.xlsx"), "9271402.def"))

        ' The code-column pair (row 5) is not stored but takes LineNo 2.
        Assert.Equal({"4/1/1/1|道路工", "4/1/1/3|舗装工", "6/1/2/0|道路工", "6/1/2/1|掘削", "6/1/2/2|残土処理",
                      "7/1/2/0|掘削m3 土砂", "7/1/2/1|運転手"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal("車道部|式|1|1|6|", Fields(dt.Rows(0)))
        Assert.Equal("|式|1|1|6|", Fields(dt.Rows(2)))
        ' A 第1-2号代価表 reference is coded 1*100+2, as is the 代価表 heading "1-2".
        Assert.Equal("|式|1|102|7|", Fields(dt.Rows(1)))
        Assert.Equal("土砂|m3|120.5|102|7|", Fields(dt.Rows(3)))
        Assert.Equal("|m3|50|0|0|備考", Fields(dt.Rows(4)))
        Assert.Equal("バックホウ|m3|100|102|7|", Fields(dt.Rows(5)))
        Assert.Equal("|人|2.5|0|0|", Fields(dt.Rows(6)))
        Assert.Empty(host.Messages)
    End Sub

    ' A 代価表 page has 14 item pairs (rows 7 to 34); the next page starts at row 42. A page whose
    ' number is the last one's carries the report on; numbering goes on across 代価表 sheets, and a
    ' sheet without 代価表 in row 0, column 8 is not read.
    <Fact>
    Public Sub PriceTablePagesContinueOrStartReports()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetRow("代価表", 0, 3, "1", Nothing, Nothing, Nothing, Nothing, "代価表")
        wb.SetCell("代価表", 1, 1, "材料費")
        wb.SetCell("代価表", 7, 3, "砂")
        wb.SetCell("代価表", 33, 3, "砕石")
        wb.SetCell("代価表", 35, 3, "見出し行")
        wb.SetCell("代価表", 42, 3, "1")
        wb.SetCell("代価表", 49, 3, "セメント")
        wb.SetCell("代価表", 84, 3, "2")
        wb.SetCell("代価表", 85, 1, "労務費")
        wb.SetCell("代価表", 91, 3, "普通作業員")
        wb.SetRow("代価表2", 0, 3, "3", Nothing, Nothing, Nothing, Nothing, "代価表")
        wb.SetCell("代価表2", 1, 1, "機械費")
        wb.SetCell("メモ", 7, 3, "無視")
        wb.Save(host.FilePath("daika.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("daika.xlsx"), "9271402.def"))

        Assert.Equal({"7/1/2/0|材料費", "7/1/2/1|砂", "7/1/2/14|砕石", "7/1/3/15|セメント",
                      "7/2/4/0|労務費", "7/2/4/1|普通作業員", "7/3/2/0|機械費"}, host.Names())
        Assert.Equal({1L, 2L, 3L}, host.Rows("LineNo=0").Rows.Cast(Of DataRow).Select(Function(r) r("USERCODE")))
        Assert.Empty(host.Messages)
    End Sub

    ' 経費計算 pages are 32 rows, their items from row 3 (row 29 is a page's last pair); each
    ' 内訳書 page raises PageNo once.
    <Fact>
    Public Sub CostSheetAndBreakdownPagesStepOnce()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetCell("経費計算", 29, 2, "舗装工")
        wb.SetCell("経費計算", 33, 2, "見出し")
        wb.SetCell("経費計算", 35, 2, "橋梁工")
        For lPage As Integer = 0 To 2
            wb.SetCell("内訳書", lPage * 42, 3, "1")
            wb.SetCell("内訳書", lPage * 42 + 7, 3, "u" & lPage)
        Next
        wb.Save(host.FilePath("pages.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("pages.xlsx"), "9271402.def"))

        Assert.Equal({"4/1/1/14|舗装工", "4/1/2/15|橋梁工", "6/1/2/0|", "6/1/2/1|u0", "6/1/3/18|u1", "6/1/4/35|u2"}, host.Names())
    End Sub
End Class
