Imports System.IO

Public Class Class1010013CsvTests
    ' 1010013: 関東地方整備局 工事数量総括表 (Shift_JIS CSV); the level is the leading white space + 1.
    <Fact>
    Public Sub ImportsLevelsFromLeadingSpaces()
        Dim host As New TestHost
        Dim sCsv As String = host.FilePath("soukatu.csv")
        ' Column 1 holds the name with its leading spaces and column 7 the notes. The asserts
        ' below expect empty rows to be skipped and a continuation line to join the name before
        ' it. They also expect nothing after 直接工事費 to be read, so 無視 never appears.
        File.WriteAllLines(sCsv, {
            "工事数量総括表,,,,,,",
            "工事区分・工種・種別・細別,規格,単位,単価,数量,金額,摘要",
            "道路改良工事,,,,,,",
            ",,,,,,区分A",
            ",,,,,,区分B",
            " 舗装工,,,,,,",
            ",,,,,,",
            ",,,,,,",
            "   表層工,再生密粒度,,,,,摘要1",
            "   (車道),,,,,,",
            ",,m2,0,250,,",
            "直接工事費,,,,,,",
            "   無視,,,,,,"}, Text.Encoding.GetEncoding("Shift_JIS"))

        Assert.Equal(0, host.ImportCsv(sCsv, "1010013.def"))

        Dim dt = host.Rows()
        Assert.Equal(3, dt.Rows.Count)
        ' Zero leading spaces gives level 1 and one space gives level 2. The two note-only rows
        ' under 道路改良工事 join into its OUTLINE1 with no separator.
        Assert.Equal({"道路改良工事", "区分A区分B"}, {dt.Rows(0)("LEVEL1"), dt.Rows(0)("OUTLINE1")})
        Assert.Equal("舗装工", dt.Rows(1)("LEVEL2"))
        Dim r = dt.Rows(2)
        Assert.Equal({4L, 1L, 1L, 5L}, {r("ReportId"), r("ReportNo"), r("PageNo"), r("LineNo")})
        ' The two name lines join with one space, and the unit and quantity come from the later
        ' row that has no name.
        Assert.Equal({"表層工 (車道)", "再生密粒度", "m2", "摘要1"}, {r("HNAME"), r("HSTAND"), r("HUNIT"), r("OUTLINE1")})
        Assert.Equal(250.0, r("QUANTITY1"))
        Assert.Equal({1L, 6L}, {r("USERCODE"), r("USERCODETYPE")})
        Assert.Empty(host.Messages)
    End Sub

    ' A CSV that cannot be opened shows the error and ends the import with nothing read.
    <Fact>
    Public Sub ACsvThatCannotBeOpenedShowsTheError()
        Dim host As New TestHost
        Assert.Equal(0, host.ImportCsv(host.FilePath("missing.csv"), "1010013.def"))
        Assert.StartsWith("エラーが発生しました。", host.Messages(0))
        Assert.Contains("一致しなかった", host.Messages(1))
        Assert.Empty(host.Rows().Rows)
    End Sub
End Class
