Imports System.IO

' Several books in one import: FormCheckMultipleBook, or the .ini beside the workbook (flag bit 0).
Public Class MultipleBookTests
    <Fact>
    Public Sub TheBookLeftUncheckedInTheDialogLosesItsRows()
        Dim host As New TestHost
        Dim sBooks As String = Nothing
        ' The answer records the book names (column 2) and check states (column 0) of rows 1 and
        ' 2, ticks only row 2, then clicks OK. It returns True, so the dialog is answered once.
        host.DialogAnswer = Function(frm)
                                Dim gHead = DialogTests.Grid(frm, "gridHead")
                                sBooks = gHead(1, 2) & "," & gHead(2, 2) & "," & gHead.GetCellCheck(1, 0).ToString() & "," & gHead.GetCellCheck(2, 0).ToString()
                                gHead.GetCellRange(2, 0).Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked
                                DialogTests.Click(frm, "cmdOK")
                                Return True
                            End Function
        host.Import(XlsWorkbookImporterTests.MakeBook(host, "two.xlsx", 2), "9170001.def")

        ' Both books arrive in the dialog unticked.
        Assert.Equal("内訳表 - 1つ目,内訳表 - 2つ目,Unchecked,Unchecked", sBooks)
        ' Only the second book's rows land: PageNo 2, with LineNo running on from 11.
        Assert.Equal({"4/1/2/11|", "4/1/2/12|", "4/1/2/13|掘削", "4/1/2/14|運搬"}, host.Names("ReportId=4"))
        Assert.Empty(host.Messages)
    End Sub

    ' Unticking a sub-document drops its rows on every page it runs over.
    <Fact>
    Public Sub AnUntickedSubDocumentLosesTheRowsOfAllItsPages()
        Dim host As New TestHost
        Dim wb As New TestWorkbook
        For s As Integer = 0 To 1
            ' The same five-row block is written twice, 13 rows apart: rows 3 to 7 and rows 16 to
            ' 20. Only columns 0, 1, 2 and 5 are filled.
            wb.SetRow("内訳表", s * 13 + 3, 0, " 道路改良工事")
            wb.SetRow("内訳表", s * 13 + 4, 0, "       掘削", 100, "m3", Nothing, Nothing, vbLf & "明細　第1号表")
            wb.SetRow("内訳表", s * 13 + 5, 0, "       盛土", 50, "m3", Nothing, Nothing, vbLf & "明細　第2号表")
            wb.SetRow("内訳表", s * 13 + 6, 0, "   直接工事費計")
            wb.SetRow("内訳表", s * 13 + 7, 0, "   工事費計")
        Next
        ' Each tuple is a row, its column 0 text and its column 2 text. Table 1 starts at rows 0
        ' and 13, so it runs over two pages. Table 2 starts at row 26.
        For Each kv In {(0, "明細　第1号", "掘削 100 m3当り"), (3, " a1", "人"), (13, "明細　第1号", "掘削 100 m3当り"), (16, " a2", "人"),
                        (17, "　　　　　　　　　　　　計", Nothing), (26, "明細　第2号", "盛土 100 m3当り"), (29, " b1", "人"), (30, "　　　　　　　　　　　　計", Nothing)}
            wb.SetRow("明細書", kv.Item1, 0, kv.Item2, Nothing, kv.Item3)
        Next
        wb.Save(host.FilePath("pages.xlsx"))
        host.DialogAnswer = Function(frm)
                                Dim gHead = DialogTests.Grid(frm, "gridHead"), gLower = DialogTests.Grid(frm, "gridLower")
                                ' Ticks both book rows, rows 1 to 2 of column 0.
                                gHead.GetCellRange(1, 0, 2, 0).Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked
                                ' Finds the first gridLower row from row 1 whose column 7 is
                                ' exactly "1" and unticks it.
                                gLower.GetCellRange(gLower.FindRow("1", 1, 7, True, True, False), 0).Checkbox = C1.Win.C1FlexGrid.CheckEnum.Unchecked
                                DialogTests.Click(frm, "cmdOK")
                                Return True
                            End Function
        host.Import(host.FilePath("pages.xlsx"), "9170001.def")

        ' Of ReportId 5, only table 2's rows remain. Nothing from either page of table 1 lands.
        Assert.Equal({"5/2/4/0|盛土", "5/2/4/1|b1"}, host.Names("ReportId=5 AND LineNo>-1"))
    End Sub

    <Fact>
    Public Sub TheIniBesideTheWorkbookChoosesTheBookWithoutTheDialog()
        Dim host As New TestHost
        Dim sBook As String = XlsWorkbookImporterTests.MakeBook(host, "two.xlsx", 2)
        ' Both sections hold a Checked key, but the assertions show that only the book named under
        ' MultiBook is imported. Its line has a trailing semicolon. UTF8Encoding(False) writes no
        ' byte-order mark.
        File.WriteAllText(host.FilePath("two.ini"), "[Other]" & vbLf & "Checked=内訳表 - 2つ目" & vbLf &
                          "[MultiBook]" & vbLf & "AutoStart = true" & vbLf & "Checked=内訳表 - 1つ目;" & vbLf, New Text.UTF8Encoding(False))
        ' Flag 1 sets bit 0, so the .ini is read.
        host.Import(sBook, "9170001.def", 1)

        ' No form of any kind was shown, not even one closed unanswered.
        Assert.Empty(host.Dialogs)
        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|掘削", "4/1/1/4|運搬"}, host.Names("ReportId=4"))
    End Sub
End Class
