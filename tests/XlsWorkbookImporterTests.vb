''' <summary>
''' Tests that importing a saved workbook with the 9170001.def definition turns its 内訳表, 明細書 and 単価表
''' sheets into rows. Each test fills a TestWorkbook cell by cell, saves it under the TestHost's
''' folder and passes that path to host.Import. The tests then read back host.Names and host.Rows
''' and compare them in sheet order, 内訳表 first, then 明細書, then 単価表. Both tests expect Import to
''' return 0 and to leave host.Messages empty.
''' </summary>
Public Class XlsWorkbookImporterTests
    ' 9170001: 13-row pages; 内訳表 levels by leading spaces (1, 3, 5, 7, 9), 明細書 and 単価表
    ' headed by 明細　第n号 / 施工　第n号 and referenced from column 5.

    ''' <summary>Saves a book whose 内訳表 holds lSections sections (one a page), each closed by
    ''' 直接工事費計 and followed by 工事費計, plus 明細　第1号 and 施工　第1-2号; returns its path.</summary>
    Friend Shared Function MakeBook(host As TestHost, sName As String, lSections As Integer) As String
        Dim wb As New TestWorkbook
        For s As Integer = 0 To lSections - 1
            ' Each section starts on its own 13-row page, so section 1 begins at row 13.
            Dim r As Integer = s * 13
            wb.SetRow("内訳表", r, 0, "本工事費内訳表")
            wb.SetRow("内訳表", r + 2, 0, "工種・種別・細別", "数量", "単位")
            wb.SetRow("内訳表", r + 3, 0, " 道路改良工事")
            wb.SetRow("内訳表", r + 4, 0, "   道路土工" & vbLf & "切土")
            ' The first line of a multi-line cell is the item name and the remaining lines become
            ' HSTAND, as row 2 of the results shows. The column-5 reference starts with vbLf, and
            ' the line after the reference comes back as OUTLINE1.
            wb.SetRow("内訳表", r + 5, 0, "       掘削" & vbLf & "土砂" & vbLf & "ﾊﾞｯｸﾎｳ掘削", 1200, "m3", Nothing, Nothing, vbLf & "明細　第1号表" & vbLf & "摘要A")
            wb.SetRow("内訳表", r + 6, 0, "       運搬" & vbLf & "DID区間無し" & vbLf & "10km", 1200, "m3", Nothing, Nothing, vbLf & "施工　第1-2号表")
            wb.SetRow("内訳表", r + 7, 0, "   直接工事費計")
            wb.SetRow("内訳表", r + 8, 0, "   工事費計")
        Next
        ' The heading's "100 m3当り" is expected to come back as QUANTITY1 100 and HUNIT m3 on the
        ' table's first row.
        wb.SetRow("明細書", 0, 0, "明細　第1号", Nothing, "掘削 100 m3当り")
        wb.SetRow("明細書", 2, 0, "名称・規格", "数量", "単位")
        wb.SetRow("明細書", 3, 0, " 土木一般世話役", 2, "人")
        wb.SetRow("明細書", 4, 0, "         バックホウ運転" & vbLf & "排出ガス対策型" & vbLf & "山積0.8m3", 1.5, "日", Nothing, Nothing, vbLf & "施工　第1-2号表")
        ' The full-width spaces before 計 reproduce the layout of the table's closing row.
        wb.SetRow("明細書", 5, 0, "　　　　　　　　　　　　計")
        wb.SetRow("単価表", 0, 0, "施工　第1-2号", Nothing, "運搬", Nothing, "DID区間無し" & vbLf & "10km", Nothing, "100 m3当り")
        wb.SetRow("単価表", 3, 0, "1" & vbLf & "ダンプトラック運転" & vbLf & "10t積級", 2.5, "日")
        wb.SetRow("単価表", 4, 0, "2" & vbLf & "運転手(一般)", 2.5, "人")
        wb.SetRow("単価表", 5, 0, "  　　　　　　　　　　　合計")
        wb.Save(host.FilePath(sName))
        Return host.FilePath(sName)
    End Function

    <Fact>
    Public Sub ImportsBreakdownDetailAndUnitPriceTables()
        Dim host As New TestHost
        Assert.Equal(0, host.Import(MakeBook(host, "sekkei.xlsx", 1), "9170001.def"))

        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|掘削", "4/1/1/4|運搬",
                      "5/1/2/0|掘削", "5/1/2/1|土木一般世話役", "5/1/2/2|バックホウ運転",
                      "6/1/2/0|運搬", "6/1/2/1|ダンプトラック運転", "6/1/2/2|運転手(一般)"}, host.Names())
        Dim dt = host.Rows()
        ' Only the first imported row is checked for a BODYDELIMITER of 1.
        Assert.Equal({"道路改良工事", 1L}, {dt.Rows(0)("LEVEL0"), dt.Rows(0)("BODYDELIMITER")})
        ' The continuation line of a level-1 cell is joined to the name with a space, not moved to
        ' HSTAND.
        Assert.Equal("道路土工 切土", dt.Rows(1)("LEVEL1"))
        Dim r = dt.Rows(2)
        Assert.Equal({"土砂" & vbCrLf & "ﾊﾞｯｸﾎｳ掘削", "m3", "摘要A"}, {r("HSTAND"), r("HUNIT"), r("OUTLINE1")})
        Assert.Equal({1200.0, 1L, 5L}, {r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({12L, 6L}, {dt.Rows(3)("USERCODE"), dt.Rows(3)("USERCODETYPE")})
        r = dt.Rows(4)
        Assert.Equal({"m3", 100.0, 1L, 5L}, {r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({"人", 2.0}, {dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1")})
        Assert.Equal({"排出ガス対策型" & vbCrLf & "山積0.8m3", 12L, 6L}, {dt.Rows(6)("HSTAND"), dt.Rows(6)("USERCODE"), dt.Rows(6)("USERCODETYPE")})
        r = dt.Rows(7)
        Assert.Equal({"DID区間無し" & vbCrLf & "10km", "m3", 100.0, 12L, 6L}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({"10t積級", "日", 2.5}, {dt.Rows(8)("HSTAND"), dt.Rows(8)("HUNIT"), dt.Rows(8)("QUANTITY1")})
        Assert.Empty(host.Messages)
    End Sub

    ' Rows 13-15 of the next page are its heading; a 単価表 page whose first data row is merged
    ' in column 0 is passed over after a 合計; a 計 or 合計 on a page's last row jumps to the next.
    <Fact>
    Public Sub SkipsPageHeadingsAndMergedUnitPricePages()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        ' Row 12 is the last row of page 0, and rows 13-15 are page 1's heading. The " 工種" on row
        ' 15 must not appear among the imported names.
        wb.SetRow("内訳表", 12, 0, "       掘削", 10, "m3")
        wb.SetRow("内訳表", 15, 0, " 工種")
        wb.SetRow("内訳表", 16, 0, "       盛土", 20, "m3")
        wb.SetRow("内訳表", 17, 0, "   直接工事費計")
        ' Each call writes a 施工 header at lRow, one data row three rows below it, and a 合計 at
        ' lTotal.
        Dim AddTable = Sub(lRow As Integer, sCode As String, sName As String, lTotal As Integer)
                           wb.SetRow("単価表", lRow, 0, sCode, Nothing, sName, Nothing, Nothing, Nothing, "1 m3当り")
                           wb.SetRow("単価表", lRow + 3, 0, vbLf & sName & "1", 1, "人")
                           wb.SetRow("単価表", lTotal, 0, "  　　　　　　　　　　　合計")
                       End Sub
        AddTable(0, "施工　第1号", "A", 4)
        AddTable(13, "施工　第2号", "B", 17)
        ' Table C's 合計 falls on row 38, the last row of page 2, so reading continues on page 3
        ' with table D.
        AddTable(26, "施工　第3号", "C", 38)
        AddTable(39, "施工　第4号", "D", 43)
        ' Table E closes with 計 on row 12, the last row of page 0, and table F starts on the next
        ' page.
        For Each kv In {(0, "明細　第1号", "E 1 m3当り"), (3, " e1", "人"), (12, "　　　　　　　　　　　　計", Nothing),
                        (13, "明細　第2号", "F 1 m3当り"), (16, " f1", "人"), (17, "　　　　　　　　　　　　計", Nothing)}
            wb.SetRow("明細書", kv.Item1, 0, kv.Item2, Nothing, kv.Item3)
        Next
        ' The merge covers table B's data row and total row in columns 0-6, so table B is expected
        ' to be missing from the results.
        wb.Merge("単価表", 16, 17, 0, 6)
        wb.Save(host.FilePath("pages.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("pages.xlsx"), "9170001.def"))

        ' The filter keeps only rows that have a line number and a name.
        Assert.Equal({"4/1/1/10|掘削", "4/1/2/11|盛土", "5/1/2/0|E", "5/1/2/1|e1", "5/2/3/0|F", "5/2/3/1|f1",
                      "6/1/2/0|A", "6/1/2/1|A1", "6/2/3/0|C", "6/2/3/1|C1", "6/3/4/0|D", "6/3/4/1|D1"}, host.Names("LineNo>-1 AND HNAME IS NOT NULL"))
        Assert.Empty(host.Messages)
    End Sub
End Class
