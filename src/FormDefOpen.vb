' Lets the user pick one definition from gsDefList as a folder plus a file in that folder, and
' returns the pick through DefId and Cancel. Load builds the grid columns, fills gridFolder with
' one row per folder ID and restores the last saved folder and file from the XML settings file.
' Each folder row change runs gridFolder_AfterRowColChange, which refills gridFile through
' LoadFile. OK (or a double-click on a file) saves both IDs back to the settings and sets DefId to
' folder ID followed by file ID. GetDefID maps a composed key string back to that same ID form.
Option Strict Off
Option Explicit On
Friend Class FormDefOpen
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Starts as True on every Load and only cmdOK_Click sets it False, so any other way out reads
    ''' as a cancel.
    ''' </summary>
    Private mbCancel As Boolean
    ''' <summary>
    ''' Folder ID followed by file ID, e.g. "01" and "05" give "0105"; reset to "" on Load and
    ''' Cancel.
    ''' </summary>
    Private msDefId As String

    Friend ReadOnly Property DefId() As String
        Get
            On Error Resume Next
            DefId = msDefId
            If Err.Number Then Err.Clear()
        End Get
    End Property
    Friend ReadOnly Property Cancel() As Boolean
        Get
            On Error Resume Next
            Cancel = mbCancel
            If Err.Number Then Err.Clear()
        End Get
    End Property
    Private Sub FormDefOpen_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        hlp.HelpNamespace = gsMLAppPath & "Help\Help.chm"
        hlp.SetHelpNavigator(Me, Windows.Forms.HelpNavigator.TopicId)
        hlp.SetShowHelp(Me, True)
        hlp.SetHelpKeyword(Me, CStr(genumHelpContextID.IDH_TABXls))
        ' The designer gives cmdHelp DialogResult Cancel, which would close the picker on a
        ' click; without it the help is shown and the picker stays open.
        cmdHelp.DialogResult = System.Windows.Forms.DialogResult.None
        ' Defaults are set before the grids fill, because filling moves rows and raises the grid
        ' events.
        mbCancel = True
        msDefId = ""
        ' InitForm must run first: LoadFolder and SetFolderFilePos look up columns by the names it
        ' assigns.
        InitForm()
        LoadFolder()
        SetFolderFilePos()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub FormDefOpen_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        On Error Resume Next
        ' Closing from the title bar counts as Cancel. Mono reports a close by OK as UserClosing too.
        If eventArgs.CloseReason = System.Windows.Forms.CloseReason.UserClosing And Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then
            mbCancel = True
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If
    End Sub
    Private Sub InitForm()
        Dim objRange As C1.Win.C1FlexGrid.CellRange

        cmdOK.Enabled = False

        ' Rows.Count = Rows.Fixed removes all data rows and keeps only the header row.
        With gridFolder
            .Rows.Count = .Rows.Fixed
            .Cols.Count = 2

            .Item(0, 0) = ""
            .Item(0, 1) = "分類"

            Call SetGridAllColTextAlignFixed(.Cols, C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter)

            objRange = .GetCellRange(0, 0, 0, .Cols.Count - 1)
            objRange.StyleNew.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter

            ' The ID column is shown only in staff mode; it stays in the grid either way because
            ' other methods read IDs from it.
            .Cols(0).Visible = gbStaffMode
            .Cols(0).Width = 1000

            .Cols(0).Name = "FolderId"
            .Cols(1).Name = "FolderName"

        End With

        With gridFile
            .Rows.Count = .Rows.Fixed
            .Cols.Count = 3

            .Item(0, 0) = ""
            .Item(0, 1) = "発注機関"
            .Item(0, 2) = "内容"

            Call SetGridAllColTextAlignFixed(.Cols, C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter)

            objRange = .GetCellRange(0, 0, 0, .Cols.Count - 1)
            objRange.StyleNew.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter

            .Cols(0).Visible = gbStaffMode

            .Cols(0).Width = 100
            .Cols(1).Width = 133

            .Cols(0).Name = "FileId"
            .Cols(1).Name = "FileName"
            .Cols(2).Name = "FileNaiyou"

        End With
    End Sub
    Private Sub SetFolderFilePos()
        Dim sPath As String
        Dim sSect As String
        Dim sKey As String
        Dim sFolderId As String
        Dim sFileId As String
        Dim lstartrow As Integer

        ' Returns a path even when the file is absent.
        sPath = GetLocalSettingFilePath(True)
        ' Without the settings file GetXmlSettingStr returns "", so no saved position is restored
        ' and the first folder and file are selected.

        lstartrow = -1
        With gridFolder
            If .Rows.Count > .Rows.Fixed Then
                ' 中間ファイルからフォルダＩＤを取得
                sSect = "XlsDefOption"
                sKey = "XlsDefFolder"
                sFolderId = GetXmlSettingStr(sPath, sSect, sKey)
                If Len(sFolderId) > 0 Then
                    ' FindRow gives -1 when nothing matches, and a match can only be a data row
                    ' (above 0), so lstartrow <= 0 means nothing was restored.
                    lstartrow = .FindRow(sFolderId, 0, .Cols("FolderId").Index, True, True, False)
                End If
            End If
        End With

        With gridFolder
            ' Going to header row 0 first makes the next assignment a real row change, so
            ' gridFolder_AfterRowColChange runs and fills gridFile for that folder before the file
            ' position is looked up below.
            .Row = 0
            If lstartrow <= 0 Then
                .Row = .Rows.Fixed
            Else
                ' 最終状態の書式フォルダを選択状態にしておく
                .Row = lstartrow
                .ShowCell(lstartrow, .Cols("FolderName").Index)
            End If
        End With

        ' A saved file is only looked for when the saved folder was found; otherwise gridFile
        ' keeps the first file of the first folder. sSect still holds the section set in the
        ' folder branch.
        If lstartrow > 0 Then
            lstartrow = -1
            With gridFile
                If .Rows.Count > .Rows.Fixed Then
                    ' 中間ファイルからファイルＩＤを取得
                    sKey = "XlsDefFile"
                    sFileId = GetXmlSettingStr(sPath, sSect, sKey)
                    If Len(sFileId) > 0 Then
                        lstartrow = .FindRow(sFileId, 0, .Cols("FileId").Index, True, True, False)
                    End If
                End If
            End With
        End If

        With gridFile
            ' Same reset as for gridFolder, so the file row always moves to the chosen row.
            .Row = 0
            If lstartrow <= 0 Then
                .Row = .Rows.Fixed
            Else
                ' 最終状態のファイルを選択状態にしておく
                .Row = lstartrow
                .ShowCell(lstartrow, .Cols("FileName").Index)
            End If
        End With
    End Sub
    Private Sub LoadFile(ByRef sFolderId As String)
        Dim indexDef As Integer
        Dim RowPos As Integer
        Dim lWidth As Integer
        On Error Resume Next

        With gridFile
            .BeginUpdate()
            ' Clears the old folder's files before listing the new one's.
            .Rows.Count = .Rows.Fixed

            RowPos = .Rows.Fixed

            ' Rows run only to UBound - 1, so the last row of gsDefList is never listed.
            For indexDef = LBound(gsDefList, 1) To UBound(gsDefList, 1) - 1

                If gsDefList(indexDef, genumDefListCol.eFolderId) = sFolderId Then
                    ' The grid grows one row per match, so RowPos always equals the next free row.
                    .Rows.Count = RowPos + 1
                    .Item(RowPos, .Cols("FileId").Index) = gsDefList(indexDef, genumDefListCol.eFileId)
                    .Item(RowPos, .Cols("FileName").Index) = gsDefList(indexDef, genumDefListCol.eFileName)
                    .Item(RowPos, .Cols("FileNaiyou").Index) = gsDefList(indexDef, genumDefListCol.eFileNaiyou)
                    RowPos = RowPos + 1
                End If

            Next indexDef


            .Row = 0
            If .Rows.Count > .Rows.Fixed Then
                .Row = .Rows.Fixed
                ' Keeps the wider of the current and auto-sized widths, so the column never
                ' shrinks: starting at 133, an auto-size to 90 stays 133, one to 200 becomes 200.
                lWidth = .Cols("FileName").Width
                .AutoSizeCol(.Cols("FileName").Index)
                If lWidth < .Cols("FileName").Width Then
                    lWidth = .Cols("FileName").Width
                End If
                .Cols("FileName").Width = lWidth
                ' OK is usable only while the folder has at least one file; an empty folder
                ' disables it.
                cmdOK.Enabled = True
            Else
                cmdOK.Enabled = False
            End If
            .EndUpdate()
        End With

        If Err.Number Then Err.Clear()
    End Sub
    Private Sub LoadFolder()
        Dim indexDef As Integer
        On Error Resume Next

        With gridFolder
            .BeginUpdate()
            .Rows.Count = .Rows.Fixed

            For indexDef = LBound(gsDefList, 1) To UBound(gsDefList, 1) - 1

                ' Folders are deduplicated by ID: a folder row is added only the first time its ID
                ' appears, so its name comes from that first entry.
                If .FindRow(gsDefList(indexDef, genumDefListCol.eFolderId), 0, .Cols("FolderId").Index, True, True, False) = -1 Then
                    .Rows.Count = .Rows.Count + 1
                    .Item(.Rows.Count - 1, .Cols("FolderId").Index) = gsDefList(indexDef, genumDefListCol.eFolderId)
                    .Item(.Rows.Count - 1, .Cols("FolderName").Index) = gsDefList(indexDef, genumDefListCol.eFolderName)
                    ' Column 1 is FolderName; every folder starts with the closed icon and
                    ' gridFolder_AfterRowColChange swaps in the open one for the current row.
                    .SetCellImage(.Rows.Count - 1, 1, ils.Images("CloseFolder"))
                End If

            Next indexDef

            .EndUpdate()
        End With

        If Err.Number Then Err.Clear()
    End Sub
    ''' <summary>
    ''' True unless both grids have a data row current, meaning there is no complete folder and file
    ''' choice.
    ''' </summary>
    Private Function InputErr() As Boolean
        Dim bErr As Boolean

        bErr = False
        With gridFolder
            If .Row < .Rows.Fixed Or .Row >= .Rows.Count Then bErr = True
        End With
        With gridFile
            If .Row < .Rows.Fixed Or .Row >= .Rows.Count Then bErr = True
        End With

        InputErr = bErr
    End Function
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sSect As String
        Dim sKey As String
        Dim sPath As String
        Dim sFolderId As String
        Dim sFileId As String
        On Error Resume Next

        If InputErr() Then Exit Sub

        sFolderId = CStr(gridFolder.Item(gridFolder.Row, gridFolder.Cols("FolderId").Index))
        sFileId = CStr(gridFile.Item(gridFile.Row, gridFile.Cols("FileId").Index))

        ' A missing settings file only skips saving the position: the pick is still returned
        ' below.
        sPath = GetLocalSettingFilePath(True)
        If Not System.IO.File.Exists(sPath) Then
            Call ShowError()
        Else
            sSect = "XlsDefOption"
            sKey = "XlsDefFolder"
            Call PutXmlSetting(sPath, sSect, sKey, sFolderId)
            sKey = "XlsDefFile"
            Call PutXmlSetting(sPath, sSect, sKey, sFileId)
        End If

        ' Same form as GetDefID returns, so the two results can be compared.
        msDefId = sFolderId & sFileId

        mbCancel = False
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        On Error Resume Next

        msDefId = ""

        mbCancel = True
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        If Err.Number = 0 Then Exit Sub
        Err.Clear()

End Sub

    Private Sub gridFile_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gridFile.DoubleClick
        On Error Resume Next

        With gridFile
            ' Double-clicks on the header row or below the last row do nothing.
            If .MouseRow >= .Rows.Fixed And .MouseRow < .Rows.Count Then
                .Row = .MouseRow
                ' Goes through the same checks and saving as the OK button.
                Call cmdOK_Click(cmdOK, New System.EventArgs())
            End If
        End With

        If Err.Number = 0 Then Exit Sub
        Err.Clear()
    End Sub


    Private Sub gridFolder_AfterRowColChange(ByVal eventSender As System.Object, ByVal eventArgs As C1.Win.C1FlexGrid.RangeEventArgs) Handles gridFolder.AfterRowColChange
        Dim OldRange As C1.Win.C1FlexGrid.CellRange = eventArgs.OldRange
        Dim NewRange As C1.Win.C1FlexGrid.CellRange = eventArgs.NewRange
        On Error Resume Next

        With gridFolder
            ' OldRange.r1 can be a header row or -1 when there was no previous row, so it is
            ' range-checked before its icon is reset.
            If OldRange.r1 >= .Rows.Fixed And OldRange.r1 < .Rows.Count Then
                .SetCellImage(OldRange.r1, .Cols("FolderName").Index, ils.Images("CloseFolder"))
            End If
            If NewRange.r1 >= .Rows.Fixed And NewRange.r1 < .Rows.Count Then
                .SetCellImage(NewRange.r1, .Cols("FolderName").Index, ils.Images("OpenFolder"))
                ' Every move to a folder row refills gridFile, which also sets its current row and
                ' the OK button.
                Call LoadFile(.Item(NewRange.r1, .Cols("FolderId").Index))
            End If
        End With

        If Err.Number = 0 Then Exit Sub
        Err.Clear()

    End Sub

    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        On Error Resume Next

        If Not System.IO.File.Exists(gsMLAppPath & "Help\BookDef.chm") Then
            MsgBox("ヘルプファイル(BookDef.chm)が見つかりません。", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "確認メッセージ")
        Else
            Dim i As Integer
            Dim sChar As String
            Dim sIds As String = ""
            Dim sTopicId As String

            With gridFolder
                If .Row >= .Rows.Fixed And .Row < .Rows.Count Then
                    sIds = sIds & .Item(.Row, .Cols("FolderId").Index)
                End If
            End With

            With gridFile
                If .Row >= .Rows.Fixed And .Row < .Rows.Count Then
                    sIds = sIds & .Item(.Row, .Cols("FileId").Index)
                End If
            End With

            sTopicId = ""

            ' The topic ID is the leading digits of folder ID plus file ID, ending at the first
            ' non-digit: "01" and "05A" give "0105", and an ID starting with a letter, or no
            ' selection, gives "".
            For i = 1 To Len(sIds)
                sChar = Mid(sIds, i, 1)
                Select Case sChar
                    Case "0" To "9"
                        sTopicId = sTopicId & sChar
                    Case Else
                        Exit For
                End Select
            Next

            Call System.Windows.Forms.Help.ShowHelp(Me, gsMLAppPath & "Help\BookDef.chm", HelpNavigator.TopicId, sTopicId)
        End If

        If Err.Number = 0 Then Exit Sub
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Finds the row whose composed key equals sDefPath and returns its folder ID followed by its
    ''' file ID.
    ''' </summary>
    Friend Function GetDefID(ByVal sDefPath As String) As String
        Dim indexDef As Integer
        Dim sPath As String
        On Error Resume Next

        For indexDef = 0 To UBound(gsDefList, 1)

            ' Key format is folder ID, file ID, "_", file name, "_", description, e.g. "01", "05",
            ' "A", "B" gives "0105_A_B".
            sPath = gsDefList(indexDef, genumDefListCol.eFolderId) & gsDefList(indexDef, genumDefListCol.eFileId) & "_" & gsDefList(indexDef, genumDefListCol.eFileName) & "_" & gsDefList(indexDef, genumDefListCol.eFileNaiyou)

            If sPath = sDefPath Then Exit For

        Next

        ' A match stops the loop with indexDef on the matching row; with no match the loop ends
        ' past UBound. indexDef is below UBound only when the match was on a row before the last,
        ' so only that case returns an ID and every other case returns "".
        If indexDef < UBound(gsDefList, 1) Then
            GetDefID = gsDefList(indexDef, genumDefListCol.eFolderId) & gsDefList(indexDef, genumDefListCol.eFileId)
        Else
            GetDefID = ""
        End If
    End Function
End Class
