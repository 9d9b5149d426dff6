Public Class XlsToMdbConverterTests
    ' 9400001: the 内訳表 / 明細書 layout of 9170001 (13-row pages, levels by 1, 3, 5, 7, 9 leading
    ' spaces); 単価表 is not read, every row read is stored.
    <Fact>
    Public Sub ImportsBreakdownAndDetailTables()
        Dim host As New TestHost
        Assert.Equal(0, host.Import(XlsWorkbookImporterTests.MakeBook(host, "kanunuki.xlsx", 1), "9400001.def"))

        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|掘削", "4/1/1/4|運搬",
                      "5/1/2/0|掘削", "5/1/2/1|土木一般世話役", "5/1/2/2|バックホウ運転"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"道路改良工事", 0L}, {dt.Rows(0)("LEVEL0"), dt.Rows(0)("BODYDELIMITER")})
        ' A heading's spec lines are appended as they are.
        Assert.Equal("道路土工 切土" & vbCrLf, dt.Rows(1)("LEVEL1"))
        Dim r = dt.Rows(2)
        Assert.Equal({"土砂" & vbCrLf & "ﾊﾞｯｸﾎｳ掘削", "m3", "摘要A"}, {r("HSTAND"), r("HUNIT"), r("OUTLINE1")})
        Assert.Equal({1200.0, 1L, 5L}, {r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({12L, 6L}, {dt.Rows(3)("USERCODE"), dt.Rows(3)("USERCODETYPE")})
        r = dt.Rows(4)
        Assert.Equal({"m3", 100.0, 1L, 5L}, {r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({"人", 2.0}, {dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1")})
        Assert.Equal({"排出ガス対策型" & vbCrLf & "山積0.8m3", 12L, 6L}, {dt.Rows(6)("HSTAND"), dt.Rows(6)("USERCODE"), dt.Rows(6)("USERCODETYPE")})
        Assert.Empty(host.Messages)
    End Sub

    ' Rows 13-15 of each page are its heading; a 明細 table goes on over the page until its 計,
    ' which jumps to the next page, also from a page's last row.
    <Fact>
    Public Sub SkipsPageHeadingsAndContinuesDetailTables()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        wb.SetRow("内訳表", 12, 0, "       掘削", 10, "m3")
        wb.SetRow("内訳表", 15, 0, "       工種", 1, "式")
        wb.SetRow("内訳表", 16, 0, "       盛土", 20, "m3")
        wb.SetRow("内訳表", 17, 0, "   直接工事費計")
        For Each kv In {(0, "明細　第1号", "A 1 m3当り"), (3, " a1", "人"), (13, "明細　第1号", "A 1 m3当り"), (16, " a2", "人"),
                        (25, "　　　　　　　　　　　　計", Nothing), (26, "明細　第2号", "B 1 m3当り"), (29, " b1", "人"), (30, "　　　　　　　　　　　　計", Nothing)}
            wb.SetRow("明細書", kv.Item1, 0, kv.Item2, Nothing, kv.Item3)
        Next
        wb.Save(host.FilePath("pages.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("pages.xlsx"), "9400001.def"))

        Assert.Equal({"4/1/1/10|掘削", "4/1/2/11|盛土", "5/1/2/0|A", "5/1/2/1|a1", "5/1/3/11|a2", "5/2/4/0|B", "5/2/4/1|b1"},
                     host.Names("LineNo>-1 AND HNAME IS NOT NULL"))
        Assert.Equal(9, host.Rows("ReportId=4 AND LineNo<10 AND LineNo>0 AND HNAME IS NULL").Rows.Count)
        Assert.Empty(host.Messages)
    End Sub
End Class
