''' <summary>
''' Builds a 本工事費内訳書 sheet with price sheets named Ａ代価 or Ｂ代価, imports each workbook under
''' 9082191.def and checks the stored records. The breakdown gives ReportId 4 records whose level
''' follows the leading spaces in column 0. Each price table gives a head record at LineNo 0 under
''' ReportId 5 (Ａ) or 6 (Ｂ), tied to its referring breakdown line by USERCODE and USERCODETYPE. The
''' three tests cover reference codes, indentation depth and page breaks.
''' </summary>
Public Class XlsReportImporterTests
    ' 9082191: every sheet is read; items take three rows (name in the second, spec, quantity, unit
    ' and Ａ/Ｂ/Ｃ/特/単/J…号 reference in the third); PageNo is the sheet's index.
    <Fact>
    Public Sub ImportsBreakdownAndReferencedPriceSheets()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        ' 表紙 yields no record but still takes sheet index 0, so the breakdown records carry PageNo
        ' 1 and the Ａ代価 and Ｂ代価 tables 2 and 3.
        wb.SetRow("表紙", 0, 0, "設計書")
        Const U As String = "本工事費内訳書"
        wb.SetRow(U, 0, 0, "本工事費内訳書")
        wb.SetRow(U, 1, 0, "費目・工種・種別・細別・規格", "数量", "単位", Nothing, Nothing, "単価番号", "摘要")
        wb.SetRow(U, 4, 0, "道路改良工事")
        wb.SetRow(U, 7, 0, "  道路土工")
        wb.SetRow(U, 10, 0, "      掘削")
        ' Ａ1号 here becomes USERCODE 1000 with type 5, and Ｂ2-3号 below becomes 2003 with type 6,
        ' linking each line to the head record of the matching price sheet.
        wb.SetRow(U, 11, 0, "土砂", 1200, "m3", Nothing, Nothing, "Ａ1号", "摘要A")
        wb.SetRow(U, 13, 0, "      運搬")
        wb.SetRow(U, 14, 0, "DID区間無し", 1200, "m3", Nothing, Nothing, "Ｂ2-3号")
        wb.SetRow(U, 16, 0, "直接工事費計")
        wb.SetRow("Ａ代価", 1, 0, "Ａ1号")
        ' Only the 100 of 100 m3 当り reaches the head record, as QUANTITY1; its name, spec and unit
        ' come from the referring 掘削 line.
        wb.SetRow("Ａ代価", 2, 0, "掘削工", Nothing, Nothing, Nothing, Nothing, Nothing, "100 m3 当り")
        wb.SetRow("Ａ代価", 6, 0, "土木一般世話役")
        wb.SetRow("Ａ代価", 7, 0, "", 2, "人")
        wb.SetRow("Ａ代価", 9, 0, "バックホウ運転")
        wb.SetRow("Ａ代価", 10, 0, "山積0.8m3", 1.5, "日")
        wb.SetRow("Ａ代価", 12, 0, "        計")
        wb.SetRow("Ｂ代価", 1, 0, "Ｂ2-3号")
        wb.SetRow("Ｂ代価", 2, 0, "運搬工", Nothing, Nothing, Nothing, Nothing, Nothing, "10 m3 当り")
        wb.SetRow("Ｂ代価", 6, 0, "ダンプトラック運転")
        wb.SetRow("Ｂ代価", 7, 0, "10t積級", 0.3, "日")
        wb.SetRow("Ｂ代価", 9, 0, "        計")
        wb.Save(host.FilePath("sekkei.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("sekkei.xlsx"), "9082191.def"))

        ' The heads of the price sheets take name, spec and unit of the line that refers to them.
        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|掘削", "4/1/1/4|運搬", "5/2/2/0|掘削", "5/2/2/1|土木一般世話役",
                      "5/2/2/2|バックホウ運転", "6/2/3/0|運搬", "6/2/3/1|ダンプトラック運転"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"道路改良工事", 1L}, {dt.Rows(0)("LEVEL0"), dt.Rows(0)("BODYDELIMITER")})
        Assert.Equal("道路土工", dt.Rows(1)("LEVEL1"))
        Dim r = dt.Rows(2)
        Assert.Equal({"土砂", "m3", "摘要A"}, {r("HSTAND"), r("HUNIT"), r("OUTLINE1")})
        Assert.Equal({1200.0, 1000L, 5L}, {r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({2003L, 6L}, {dt.Rows(3)("USERCODE"), dt.Rows(3)("USERCODETYPE")})
        r = dt.Rows(4)
        Assert.Equal({"土砂", "m3", 100.0, 1000L, 5L}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({"人", 2.0}, {dt.Rows(5)("HUNIT"), dt.Rows(5)("QUANTITY1")})
        Assert.Equal({"山積0.8m3", "日", 1.5}, {dt.Rows(6)("HSTAND"), dt.Rows(6)("HUNIT"), dt.Rows(6)("QUANTITY1")})
        r = dt.Rows(7)
        Assert.Equal({"DID区間無し", "m3", 10.0, 2003L, 6L}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Equal({"10t積級", 0.3}, {dt.Rows(8)("HSTAND"), dt.Rows(8)("QUANTITY1")})
        Assert.Empty(host.Messages)
    End Sub

    ' Indents of 0, 2, 4, 6 and a deepest 8 give levels 0 to 3 and the name; a J…号 reference
    ' (half-width, as its UserCodeFormat) links to type 10.
    <Fact>
    Public Sub LevelsFollowADeepestIndentOfEightAndJReferencesLink()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const U As String = "本工事費内訳書"
        For Each kv In {(4, "道路改良工事"), (7, "  道路土工"), (10, "    掘削工"), (13, "      掘削"), (16, "        土砂掘削"), (19, "直接工事費計")}
            wb.SetRow(U, kv.Item1, 0, kv.Item2)
        Next
        ' Row 17 is the third row of the 土砂掘削 item, so its quantity, unit and J3号 reference belong
        ' to that record.
        wb.SetRow(U, 17, 0, "", 1200, "m3", Nothing, Nothing, "J3号")
        wb.Save(host.FilePath("levels.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("levels.xlsx"), "9082191.def"))

        Dim dt = host.Rows()
        Assert.Equal({"道路改良工事", "道路土工", "掘削工", "掘削", "土砂掘削"}, {dt.Rows(0)("LEVEL0"), dt.Rows(1)("LEVEL1"), dt.Rows(2)("LEVEL2"), dt.Rows(3)("LEVEL3"), dt.Rows(4)("HNAME")})
        Assert.Equal({3000L, 10L}, {dt.Rows(4)("USERCODE"), dt.Rows(4)("USERCODETYPE")})
    End Sub

    ' 内訳書 pages are 40 rows (row 40-42 head the next page), 代価 pages 42; a page under the same
    ' Ａ…号 continues its table, a 計 line jumps to the next page.
    <Fact>
    Public Sub FollowsPagesAndContinuedTables()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const U As String = "本工事費内訳書", A As String = "Ａ代価"
        ' Item names sit every third row from row 4, so rows 4 and 37 are slots 1 and 12; 費目 at
        ' row 40 falls in the next page's heading and does not appear among the named records, and
        ' 項目13 at row 44 continues as LineNo 13.
        For Each kv In {(4, "項目1"), (37, "項目12"), (40, "費目"), (44, "項目13")}
            wb.SetRow(U, kv.Item1, 0, "      " & kv.Item2)
        Next
        wb.SetRow(U, 47, 0, "直接工事費計")
        ' The second 42-row Ａ代価 page starts at row 42; Ａ1号 again at row 43 continues table 1, so
        ' a13 gets LineNo 13, and after the 計 at row 51 reading resumes at row 84, where Ａ2号 opens
        ' ReportNo 3.
        For Each kv In {(1, "Ａ1号"), (2, "A"), (6, "a1"), (39, "a12"), (43, "Ａ1号"), (44, "A"), (48, "a13"), (51, "        計"),
                        (85, "Ａ2号"), (86, "B"), (90, "b1"), (93, "        計")}
            wb.SetRow(A, kv.Item1, 0, kv.Item2)
        Next
        wb.Save(host.FilePath("pages.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("pages.xlsx"), "9082191.def"))

        Assert.Equal({"4/1/0/1|項目1", "4/1/0/12|項目12", "4/1/0/13|項目13",
                      "5/2/1/0|A", "5/2/1/1|a1", "5/2/1/12|a12", "5/2/1/13|a13", "5/3/1/0|B", "5/3/1/1|b1"},
                     host.Names("LineNo>-1 AND HNAME IS NOT NULL"))
        Assert.Empty(host.Messages)
    End Sub
End Class
