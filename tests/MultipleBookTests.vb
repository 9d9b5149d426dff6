Imports System.IO

' Several books in one import: FormCheckMultipleBook, or the .ini beside the workbook (flag bit 0).
Public Class MultipleBookTests
    <Fact>
    Public Sub TheBookLeftUncheckedInTheDialogLosesItsRows()
        Dim host As New TestHost
        Dim sBooks As String = Nothing
        host.DialogAnswer = Function(frm)
                                Dim gHead = DialogTests.Grid(frm, "gridHead")
                                sBooks = gHead(1, 2) & "," & gHead(2, 2) & "," & gHead.GetCellCheck(1, 0).ToString() & "," & gHead.GetCellCheck(2, 0).ToString()
                                gHead.GetCellRange(2, 0).Checkbox = C1.Win.C1FlexGrid.CheckEnum.Checked
                                DialogTests.Click(frm, "cmdOK")
                                Return True
                            End Function
        host.Import(XlsWorkbookImporterTests.MakeBook(host, "two.xlsx", 2), "9170001.def")

        Assert.Equal("内訳表 - 1つ目,内訳表 - 2つ目,Unchecked,Unchecked", sBooks)
        Assert.Equal({"4/1/2/11|", "4/1/2/12|", "4/1/2/13|掘削", "4/1/2/14|運搬"}, host.Names("ReportId=4"))
        Assert.Empty(host.Messages)
    End Sub

    <Fact>
    Public Sub TheIniBesideTheWorkbookChoosesTheBookWithoutTheDialog()
        Dim host As New TestHost
        Dim sBook As String = XlsWorkbookImporterTests.MakeBook(host, "two.xlsx", 2)
        File.WriteAllText(host.FilePath("two.ini"), "[Other]" & vbLf & "Checked=内訳表 - 2つ目" & vbLf &
                          "[MultiBook]" & vbLf & "AutoStart = true" & vbLf & "Checked=内訳表 - 1つ目;" & vbLf, New Text.UTF8Encoding(False))
        host.Import(sBook, "9170001.def", 1)

        Assert.Empty(host.Dialogs)
        Assert.Equal({"4/1/1/1|", "4/1/1/2|", "4/1/1/3|掘削", "4/1/1/4|運搬"}, host.Names("ReportId=4"))
    End Sub
End Class
