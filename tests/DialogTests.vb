Imports System.IO
Imports C1.Win.C1FlexGrid
Imports EldeBex.LpXls2018

' The layout picker (FormDefOpen), answered as a user would.
Public Class DialogTests
    ''' <summary>
    ''' LandSetting.xml is read from the folder of the library assembly. Any test that changes it
    ''' saves its text first and writes it back in Finally, so later tests start from the same
    ''' setting.
    ''' </summary>
    Private Shared ReadOnly msSetting As String = Path.Combine(Path.GetDirectoryName(GetType(ClassXls).Assembly.Location), "LandSetting.xml")

    ''' <summary>
    ''' Searches the form's child controls at every depth and takes the first match. If no control
    ''' has that name, indexing the empty result throws. The match is returned as a C1FlexGrid, so a
    ''' control of another type fails the conversion.
    ''' </summary>
    Friend Shared Function Grid(ByVal frm As Form, ByVal sName As String) As C1FlexGrid
        Return frm.Controls.Find(sName, True)(0)
    End Function

    ' Clicks from the form's message queue, so that a message box the click opens is answered.
    Friend Shared Sub Click(ByVal frm As Form, ByVal sName As String)
        Dim btn As Button = frm.Controls.Find(sName, True)(0)
        ' The click is queued on the form's message loop, so Click returns and the timer's Tick
        ' handler finishes before PerformClick runs.
        frm.BeginInvoke(New Action(AddressOf btn.PerformClick))
    End Sub

    ''' <summary>
    ''' Reads one column as text for every row below the fixed rows, top to bottom. For example,
    ''' with 1 fixed row and 8 rows, rows 1 to 7 give seven values, matching the seven ids in
    ''' FOLDERS.
    ''' </summary>
    Private Shared Function Column(ByVal grd As C1FlexGrid, ByVal lCol As Integer) As String()
        Return Enumerable.Range(grd.Rows.Fixed, grd.Rows.Count - grd.Rows.Fixed).Select(Function(r) CStr(grd(r, lCol))).ToArray()
    End Function

    ' Picks folder and file by their ids, or only reads the choice shown when sFolder is Nothing.
    Private Shared Function Picker(ByVal sFolder As String, ByVal sFile As String, ByVal colSeen As List(Of String)) As Func(Of Form, Boolean)
        ' The function is meant for TestHost.DialogAnswer. It returns False for any other form, so
        ' TestHost offers that form again on a later tick. True marks the picker as answered.
        Return Function(frm)
                   If frm.GetType().Name <> "FormDefOpen" Then Return False
                   Dim gFolder = Grid(frm, "gridFolder"), gFile = Grid(frm, "gridFile")
                   ' The entry is recorded before anything is selected, so it shows the choice
                   ' preselected when the picker opened. For example, "9020009 902,...,944 False"
                   ' means folder 902, file 0009, the folder ids, and the id column hidden.
                   colSeen.Add(gFolder(gFolder.Row, 0) & gFile(gFile.Row, 0) & " " & String.Join(",", Column(gFolder, 0)) & " " & gFolder.Cols(0).Visible)
                   If sFolder Is Nothing Then
                       Click(frm, "cmdCancel")
                   Else
                       ' FindRow searches from row 0 in column 0, case-sensitive, for a full
                       ' match, without wrapping. The file is looked up only after the folder row
                       ' is set.
                       gFolder.Row = gFolder.FindRow(sFolder, 0, 0, True, True, False)
                       gFile.Row = gFile.FindRow(sFile, 0, 0, True, True, False)
                       Click(frm, "cmdOK")
                   End If
                   Return True
               End Function
    End Function

    <Fact>
    Public Sub ThePickerRunsTheChosenLayoutAndPreselectsItNextTime()
        Dim sSaved As String = File.ReadAllText(msSetting)
        Try
            Dim host As New TestHost
            Dim colSeen As New List(Of String)
            Const FOLDERS As String = "902,908,917,927,933,940,944"
            ' With StaffMode off, the id column stays hidden, so each colSeen entry ends in
            ' "False".
            host.Xls.StaffMode = False

            host.DialogAnswer = Picker("902", "0009", colSeen)
            Assert.Equal(0, host.Import(ClassXlsTests.SmallBook(host), ""))
            Assert.False(host.Xls.Cancel)
            Assert.Equal({"4/1/1/1|"}, host.Names())

            ' The second opening still preselects 902/0009, the choice of the first import. This
            ' layout leaves exactly one message box, whose text is checked.
            host.DialogAnswer = Picker("927", "1401", colSeen)
            host.Import(ClassXlsTests.SmallBook(host), "")
            Assert.Contains("一致しなかった", Assert.Single(host.Messages))

            ' Cancel imports nothing: the rows of the last import stay.
            host.DialogAnswer = Picker(Nothing, Nothing, colSeen)
            ' Progress is cleared here so the Empty assertion covers only the cancelled import.
            host.Progress.Clear()
            Assert.Equal(0, host.Import(ClassXlsTests.SmallBook(host), ""))
            Assert.True(host.Xls.Cancel)
            Assert.Empty(host.Progress)
            ' There is one entry per opening. The third shows 927/1401, because the second
            ' import's choice is remembered even though it reported a message.
            Assert.Equal({"9020009 " & FOLDERS & " False", "9020009 " & FOLDERS & " False", "9271401 " & FOLDERS & " False"}, colSeen)
        Finally
            File.WriteAllText(msSetting, sSaved)
        End Try
    End Sub

    <Fact>
    Public Sub XlsEtcLoadListsTheOtherLayoutAndStaffModeShowsTheIds()
        Dim sSaved As String = File.ReadAllText(msSetting)
        Try
            ' Filling the empty XlsEtcLoad element adds folder 999 to the list. StaffMode True
            ' then shows the id column, which the entry's "True" confirms.
            File.WriteAllText(msSetting, sSaved.Replace("<XlsEtcLoad></XlsEtcLoad>", "<XlsEtcLoad>9990001</XlsEtcLoad>"))
            Dim host As New TestHost
            Dim colSeen As New List(Of String)
            host.Xls.StaffMode = True
            host.DialogAnswer = Picker(Nothing, Nothing, colSeen)
            host.Import(ClassXlsTests.SmallBook(host), "")
            Assert.Equal({"9020009 902,908,917,927,933,940,944,999 True"}, colSeen)
        Finally
            File.WriteAllText(msSetting, sSaved)
        End Try
    End Sub

    ' Escape presses ｷｬﾝｾﾙ: the picker closes as cancelled, without the help.
    <Fact>
    Public Sub EscapeCancelsThePicker()
        Dim host As New TestHost
        Dim lStep As Integer = 0
        host.DialogAnswer = Function(frm)
                                ' lStep counts each time the open picker is offered. The answer
                                ' always returns False, so the same form is offered again on every
                                ' timer tick.
                                lStep += 1
                                ' ProcessDialogKey is protected, so it is called through
                                ' reflection with Escape. It is queued on the form's loop, as
                                ' Click is.
                                If lStep = 1 Then frm.BeginInvoke(New Action(Sub() frm.GetType().GetMethod("ProcessDialogKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {Keys.Escape})))
                                ' If the picker is still open on the 20th offer, Cancel is clicked
                                ' so that the import does not wait for ever.
                                If lStep = 20 Then Click(frm, "cmdCancel")
                                Return False
                            End Function
        host.Import(ClassXlsTests.SmallBook(host), "")
        Assert.True(host.Xls.Cancel)
        Assert.Empty(host.Messages)
    End Sub

    ' The help leaves the picker open, and OK still imports.
    <Fact>
    Public Sub TheHelpButtonSaysWhenTheHelpFileIsMissing()
        Dim sSaved As String = File.ReadAllText(msSetting)
        Try
            Dim host As New TestHost
            ' The library's path is pointed at the fresh test folder, where no help file exists.
            host.Xls.MLAppPath = host.Folder & "\"
            Dim lStep As Integer = 0
            Dim colSeen As New List(Of String)
            host.DialogAnswer = Function(frm)
                                    lStep += 1
                                    ' On the first offer only Help is clicked. Offers 2 to 9 do
                                    ' nothing, which leaves time for the message box to be
                                    ' answered. From the 10th offer on, a fresh Picker chooses
                                    ' 902/0009 and clicks OK.
                                    If lStep = 1 Then Click(frm, "cmdHelp")
                                    If lStep < 10 Then Return False
                                    Return Picker("902", "0009", colSeen)(frm)
                                End Function
            host.Import(ClassXlsTests.SmallBook(host), "")
            ' Exactly one message box was shown, and it came from the Help click.
            Assert.Equal({"ヘルプファイル(BookDef.chm)が見つかりません。"}, host.Messages)
            Assert.False(host.Xls.Cancel)
            Assert.Equal({"4/1/1/1|"}, host.Names())
        Finally
            File.WriteAllText(msSetting, sSaved)
        End Try
    End Sub
End Class
