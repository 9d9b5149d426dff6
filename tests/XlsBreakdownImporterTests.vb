''' <summary>
''' Builds a 工事数量総括表 sheet whose column 0 packs name, spec lines and a ﾚﾍﾞﾙ marker separated by line
''' feeds, imports it under 9020009.def and checks the stored records.
''' </summary>
Public Class XlsBreakdownImporterTests
    ' 9020009: 工事数量総括表, the level after ﾚﾍﾞﾙ in the fourth line of column 0.
    <Fact>
    Public Sub ImportsLevelsQuantitiesAndUnits()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const S As String = "工事数量総括表"
        wb.SetRow(S, 0, 0, "工事数量総括表")
        wb.SetRow(S, 3, 0, "道路改良工事" & vbLf & vbLf & vbLf & "ﾚﾍﾞﾙ 1")
        wb.SetRow(S, 4, 0, "  土工" & vbLf & vbLf & vbLf & "ﾚﾍﾞﾙ 2")
        wb.SetRow(S, 5, 0, "    掘削工" & vbLf & "掘削" & vbLf & "土砂" & vbLf & "ﾚﾍﾞﾙ 4", 120.5, "m3", "備考A")
        wb.SetRow(S, 6, 0, " 直接工事費計")
        wb.SetRow(S, 7, 0, "無視される" & vbLf & vbLf & vbLf & "ﾚﾍﾞﾙ 1")
        wb.Save(host.FilePath("soukatu.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("soukatu.xlsx"), "9020009.def"))

        Dim dt = host.Rows()
        ' Six sheet rows give three records: the title, the 直接工事費計 row and the ﾚﾍﾞﾙ 1 row after it
        ' produce none.
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal("道路改良工事", dt.Rows(0)("LEVEL1"))
        Assert.Equal(1L, dt.Rows(0)("BODYDELIMITER"))
        Assert.Equal("土工", dt.Rows(1)("LEVEL2"))
        Dim r = dt.Rows(2)
        Assert.Equal({4L, 1L, 1L, 3L}, {r("ReportId"), r("ReportNo"), r("PageNo"), r("LineNo")})
        Assert.Equal("掘削工", r("HNAME"))
        ' The two middle lines of the cell become the spec, rejoined with CRLF, and the name loses
        ' its leading spaces.
        Assert.Equal("掘削" & vbCrLf & "土砂", r("HSTAND"))
        Assert.Equal("m3", r("HUNIT"))
        Assert.Equal(120.5, r("QUANTITY1"))
        Assert.Equal("備考A", r("OUTLINE1"))
        Assert.Equal({1L, 6L}, {r("USERCODE"), r("USERCODETYPE")})
        Assert.Empty(host.Messages)
    End Sub
End Class
