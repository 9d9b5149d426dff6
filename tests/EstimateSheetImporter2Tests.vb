Public Class EstimateSheetImporter2Tests
    ' 9440001: sheet ESTIMA, one line a row after the header "費目・工種・施工名称など" in column 0,
    ' up to "直接工事費". Columns 1 to 4 give levels 0 to 3; a name in column 6 makes a detail line.
    <Fact>
    Public Sub ImportsLevelsAndNumberedDetails()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        Const S As String = "ESTIMA"
        wb.SetRow(S, 0, 0, "工事費内訳表")
        wb.SetRow(S, 1, 0, "費目・工種・施工名称など")
        wb.SetRow(S, 2, 0, Nothing, "本工事費")
        wb.SetRow(S, 3, 0, Nothing, Nothing, "舗装工")
        wb.SetRow(S, 4, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "表層工" & vbLf & "再生密粒度" & vbLf & "t=5cm", 250, "m2")
        wb.SetRow(S, 5, 0, Nothing, Nothing, Nothing, Nothing, Nothing, "小計")
        wb.SetRow(S, 6, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "区画線工", 40)
        wb.SetRow(S, 7, 0, "直接工事費")
        wb.SetRow(S, 8, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "読まない", 1, "式")
        wb.Save(host.FilePath("estima.xlsx"))

        Assert.Equal(0, host.Import(host.FilePath("estima.xlsx"), "9440001.def"))

        ' The 小計 row (column 5) is dropped but uses up line 4.
        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|表層工", "4/1/1/5|区画線工"}, host.Names())
        Dim dt = host.Rows()
        Assert.Equal({"本工事費", "式", 1.0}, {dt.Rows(0)("LEVEL0"), dt.Rows(0)("HUNIT"), dt.Rows(0)("QUANTITY1")})
        Assert.Equal({"舗装工", "式", 1.0}, {dt.Rows(1)("LEVEL1"), dt.Rows(1)("HUNIT"), dt.Rows(1)("QUANTITY1")})
        Dim r = dt.Rows(2)
        Assert.Equal({"再生密粒度 t=5cm", "m2", 250.0}, {r("HSTAND"), r("HUNIT"), r("QUANTITY1")})
        Assert.Equal({1L, 6L}, {r("USERCODE"), r("USERCODETYPE")})
        ' An empty unit is kept as a full-width space; details are numbered on.
        r = dt.Rows(3)
        Assert.Equal({"　", 40.0, 2L, 6L}, {r("HUNIT"), r("QUANTITY1"), r("USERCODE"), r("USERCODETYPE")})
        Assert.Empty(host.Messages)
    End Sub
End Class
