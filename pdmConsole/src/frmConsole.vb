' Handles the console form's tab switching, user and machine filter choice, period stepping, and
' the preview, printing and text export of whichever result grid is on screen. DispDataS holds the
' shown tab's number. PrintEdit or CSVEdit reads it to pick a grid and row count and turn the rows
' into the shared string PrintData, and PrintFinalEdit must run afterward to prepend a title and
' period header. Preview, print and export all follow that order: build, check, then header. They
' stop while PrintData is empty. TBLSort reorders AccessInfoTbl in place using keys chosen through
' IMSort and IUSort.
Imports System.Data.OleDb
Imports System.Math
Imports System.IO

Partial Public Class frmConsole
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sorts AccessInfoTbl(1 .. AccessInfoTblCount) ascending in place. With IMSort and IUSort both
    ''' set the key is MM, then UU, then dbDateTime; with one flag it is that field then dbDateTime;
    ''' with neither it is dbDateTime alone. Each pass stops at the first out-of-order neighbour
    ''' pair, swaps it through AccessInfoWk and starts again from index 1. Example with IMSort only
    ''' and MM values 3,1,2: swap to 1,3,2, restart, swap to 1,2,3, then a pass with no swap ends
    ''' the loop. Fewer than two entries skip the For and end at once.
    ''' </summary>
    Private Sub TBLSort(ByVal SortSW As Integer)
        Dim I As Integer
        Dim Changesw As Boolean

        Do
            ' Reset on every pass and set only when a pair must swap, so entries with fully equal
            ' keys never swap and ties cannot keep the loop running.
            Changesw = False
            For I = 1 To AccessInfoTblCount - 1
                If IMSort And IUSort Then         ''<MM,UU>
                    If AccessInfoTbl(I).MM > AccessInfoTbl(I + 1).MM Then
                        Changesw = True
                    ElseIf AccessInfoTbl(I).MM = AccessInfoTbl(I + 1).MM Then
                        If AccessInfoTbl(I).UU > AccessInfoTbl(I + 1).UU Then
                            Changesw = True
                        ElseIf AccessInfoTbl(I).UU = AccessInfoTbl(I + 1).UU Then
                            If AccessInfoTbl(I).dbDateTime > AccessInfoTbl(I + 1).dbDateTime Then
                                Changesw = True
                            End If
                        End If
                    End If
                ElseIf IMSort Then      ''<MM>
                    If AccessInfoTbl(I).MM > AccessInfoTbl(I + 1).MM Then
                        Changesw = True
                    ElseIf AccessInfoTbl(I).MM = AccessInfoTbl(I + 1).MM Then
                        If AccessInfoTbl(I).dbDateTime > AccessInfoTbl(I + 1).dbDateTime Then
                            Changesw = True
                        End If
                    End If
                ElseIf IUSort Then      ''<UU>
                    If AccessInfoTbl(I).UU > AccessInfoTbl(I + 1).UU Then
                        Changesw = True
                    ElseIf AccessInfoTbl(I).UU = AccessInfoTbl(I + 1).UU Then
                        If AccessInfoTbl(I).dbDateTime > AccessInfoTbl(I + 1).dbDateTime Then
                            Changesw = True
                        End If
                    End If

                Else                    ''<初期値>
                    If AccessInfoTbl(I).dbDateTime > AccessInfoTbl(I + 1).dbDateTime Then
                        Changesw = True
                    End If
                End If
                If Changesw = True Then
                    AccessInfoWk = AccessInfoTbl(I)
                    AccessInfoTbl(I) = AccessInfoTbl(I + 1)
                    AccessInfoTbl(I + 1) = AccessInfoWk
                    ' Leaving the For after a single swap makes the outer loop rescan from index
                    ' 1, so every swap costs one more scan from the top.
                    Exit For
                End If
            Next I
        Loop While Changesw = True

    End Sub


    Private Sub Tab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tab.Click

        ' ReDraw is called before DispDataS changes, so it still sees the number of the tab that
        ' was showing. DispDataS then becomes the new tab index plus one, so the first tab is 1.
        ' The print and export code treats a DispDataS of 0 as nothing shown.
        Call ReDraw()
        ' 表示中のタブの変数情報を更新する
        DispDataS = Tab.SelectedIndex + 1

    End Sub


    ''' <summary>
    ''' Opens the user-assignment dialog modally, then rebuilds lblUserAssign from UserAssignKind.
    ''' Kind 1 names the first entry of UserInfoTbl. Kinds 2 and 3 name the first entry of
    ''' SectionInfoTbl, with the suffix for that section only or that section and everything below
    ''' it. An empty table or any other kind leaves the label as it was. PrintFinalEdit copies this
    ''' label into the per-user report header.
    ''' </summary>
    Private Sub ButtonUserAssign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUserAssign.Click

        OPFlag = False
        ' フォーカス変更時にフラグＯＦＦ

        frmUserAssign.ShowDialog()
        ' The results are read afterwards from shared variables such as UserAssignKind and
        ' UserInfoTbl, not from the dialog form itself.
        frmUserAssign.Close()

        Select Case UserAssignKind
            Case 1
                If UserInfoCnt > 0 Then
                    lblUserAssign.Text = "指定種別<指定先>：ユーザ指定<" & UserInfoTbl(1).UserName & ">"
                End If
            Case 2
                If SectionInfoCnt > 0 Then
                    lblUserAssign.Text = "指定種別<指定先>：部署指定<" & SectionInfoTbl(1).SectionName & ">のみ"
                End If
            Case 3
                If SectionInfoCnt > 0 Then
                    lblUserAssign.Text = "指定種別<指定先>：部署指定<" & SectionInfoTbl(1).SectionName & ">以下全て"
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Machine counterpart of the user-assignment handler. Kinds 1 to 3 select MachineInfoTbl(1) or
    ''' MSectionInfotbl(1), guarded by MachineInfoCnt and MSectionInfoCnt. The resulting
    ''' lblMachineAssign text is what PrintFinalEdit puts in the per-machine header.
    ''' </summary>
    Private Sub ButtonMachineAssign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonMachineAssign.Click

        OPFlag = False
        ' フォーカス変更時にフラグＯＦＦ

        frmMachineAssign.ShowDialog()
        frmMachineAssign.Close()

        Select Case MachineAssignKind
            Case 1
                If MachineInfoCnt > 0 Then
                    lblMachineAssign.Text = "指定種別<指定先>：マシン指定<" & MachineInfoTbl(1).MachineName & ">"
                End If
            Case 2
                If MSectionInfoCnt > 0 Then
                    lblMachineAssign.Text = "指定種別<指定先>：部署指定<" & MSectionInfotbl(1).SectionName & ">のみ"
                End If
            Case 3
                If MSectionInfoCnt > 0 Then
                    lblMachineAssign.Text = "指定種別<指定先>：部署指定<" & MSectionInfotbl(1).SectionName & ">以下全て"
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Preview first builds PrintData from the visible grid. It stops with a message if no tab is
    ''' selected or the grid yields nothing, then prepends the header and shows PreView modally.
    ''' </summary>
    Private Sub プレビューZToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles プレビューZToolStripMenuItem.Click

        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the wait cursor appear before the string building starts.
        Application.DoEvents()

        Call PrintEdit(", ", ControlChars.CrLf)                 ''変換テーブルの取得
        ' Or evaluates both conditions, and either one means there is nothing to show. The test
        ' must come before PrintFinalEdit, because the header alone would make PrintData
        ' non-empty.
        If DispDataS = 0 Or PrintData = "" Then
            Cursor.Current = Cursors.Default
            Application.DoEvents()
            MsgBox("データは表示されていません。", MsgBoxStyle.OkOnly, "pdmConsole")
            Exit Sub
        End If
        Call PrintFinalEdit()                                   ''最後の編集
        Cursor.Current = Cursors.Default
        Application.DoEvents()

        PreView.ShowDialog()
        PreView.Close()

    End Sub

    ''' <summary>
    ''' Rebuilds PrintData as fixed-width text from the grid of the tab numbered DispDataS. It reads
    ''' rows 0 .. J-1, where J is that tab's DispCount value, not the grid's own row count. Sw goes
    ''' between fields and Sw2 after the fourth field. The callers pass ", " and CrLf, so each
    ''' record prints as two lines: work number through section name, then file name and usage time.
    ''' DispDataS of 0, an unmatched value or zero rows leave PrintData empty.
    ''' </summary>
    Private Sub PrintEdit(ByVal Sw As String, ByVal Sw2 As String)

        Dim I As Integer
        Dim J As Integer
        Dim DataGrid As DataGridView

        PrintData = ""

        Select Case DispDataS
            Case 0
                Exit Sub
            Case IchiranDisp
                DataGrid = dgvIchiran
                J = DispCountI
                ' Each field is padded to its width (20, 40, 32, 32, 100, then 10) and passed to
                ' MidB with start 1 and that same width, so columns line up from row to row.
                ' Example with J = 2: record 1 first line, CrLf, record 1 second line, CrLf,
                ' record 2 first line, CrLf, record 2 second line, with no CrLf after the last
                ' record.
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(0).Value.ToString.PadRight(20, " "c), 1, 20) & Sw  '作業番号
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(1).Value.ToString.PadRight(40, " "c), 1, 40) & Sw  '種別
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(2).Value.ToString.PadRight(32, " "c), 1, 32) & Sw  'ユーザ名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(3).Value.ToString.PadRight(32, " "c), 1, 32) & Sw2  '部署名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(4).Value.ToString.PadRight(100, " "c), 1, 100) & Sw 'ﾌｧｲﾙ名称
                    ' Usage time is padded on the left so values right-align, and no separator
                    ' follows the last field of a record.
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(5).Value.ToString.PadLeft(10, " "c), 1, 10)  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            ' The user, machine, file-name and other tabs repeat the same layout, each with its
            ' own grid and DispCount value.
            Case UserIchiranDisp
                DataGrid = dgvUser
                J = DispCountU
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(0).Value.ToString.PadRight(20, " "c), 1, 20) & Sw  '作業番号
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(1).Value.ToString.PadRight(40, " "c), 1, 40) & Sw  '種別
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(2).Value.ToString.PadRight(32, " "c), 1, 32) & Sw  'ユーザ名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(3).Value.ToString.PadRight(32, " "c), 1, 32) & Sw2  '部署名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(4).Value.ToString.PadRight(100, " "c), 1, 100) & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(5).Value.ToString.PadLeft(10, " "c), 1, 10)  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            Case MachineIchiranDisp
                DataGrid = dgvMachine
                J = DispCountM
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(0).Value.ToString.PadRight(20, " "c), 1, 20) & Sw  '作業番号
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(1).Value.ToString.PadRight(40, " "c), 1, 40) & Sw  '種別
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(2).Value.ToString.PadRight(32, " "c), 1, 32) & Sw  'ユーザ名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(3).Value.ToString.PadRight(32, " "c), 1, 32) & Sw2  '部署名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(4).Value.ToString.PadRight(100, " "c), 1, 100) & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(5).Value.ToString.PadLeft(10, " "c), 1, 10)  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            Case Fdisp
                DataGrid = dgvFile
                J = DispCountF
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(0).Value.ToString.PadRight(20, " "c), 1, 20) & Sw  '作業番号
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(1).Value.ToString.PadRight(40, " "c), 1, 40) & Sw  '種別
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(2).Value.ToString.PadRight(32, " "c), 1, 32) & Sw  'ユーザ名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(3).Value.ToString.PadRight(32, " "c), 1, 32) & Sw2  '部署名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(4).Value.ToString.PadRight(100, " "c), 1, 100) & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(5).Value.ToString.PadLeft(10, " "c), 1, 10)  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            Case Odisp
                DataGrid = dgvOther
                J = DispCountO
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(0).Value.ToString.PadRight(20, " "c), 1, 20) & Sw  '作業番号
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(1).Value.ToString.PadRight(40, " "c), 1, 40) & Sw  '種別
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(2).Value.ToString.PadRight(32, " "c), 1, 32) & Sw  'ユーザ名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(3).Value.ToString.PadRight(32, " "c), 1, 32) & Sw2  '部署名
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(4).Value.ToString.PadRight(100, " "c), 1, 100) & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & MidB(DataGrid.Rows(I - 1).Cells(5).Value.ToString.PadLeft(10, " "c), 1, 10)  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
        End Select

    End Sub

    ''' <summary>
    ''' Prepends a header to PrintData, so it must run after PrintEdit or CSVEdit has rebuilt that
    ''' string; calling it twice without a rebuild would stack two headers. The title depends on the
    ''' tab, and the user and machine tabs add their assignment label line. Every tab then gets the
    ''' period line and a dashed rule ending in CrLf.
    ''' </summary>
    Private Sub PrintFinalEdit()
        '２．表示最後の編集

        Dim S As String

        S = ""
        Select Case DispDataS
            Case IchiranDisp
                S = "印刷一覧" & ControlChars.CrLf & ControlChars.CrLf
                S = S & "　　" & "集計期間："
            Case UserIchiranDisp
                S = "ユーザ別印刷一覧" & ControlChars.CrLf & ControlChars.CrLf
                S = S & "　" & lblUserAssign.Text & ControlChars.CrLf
                S = S & "　　" & "集計期間："
            Case MachineIchiranDisp
                S = "マシン別印刷一覧" & ControlChars.CrLf & ControlChars.CrLf
                S = S & "　" & lblMachineAssign.Text & ControlChars.CrLf
                S = S & "　　" & "集計期間："
            Case Fdisp
                S = "ファイル名指定" & ControlChars.CrLf & ControlChars.CrLf
                S = S & "　　" & "集計期間："
            Case Odisp
                S = "その他" & ControlChars.CrLf & ControlChars.CrLf
                S = S & "　　" & "集計期間："
        End Select

        ' DispIndexFp keeps the period index stored for each tab, read here through DispDataS. For
        ' index 13 the line shows only the range mark and the end year and month. Any other index
        ' prints both ends, the start as year 年 month 月 followed by the range mark, then the end
        ' in the same form.
        If DispIndexFp(DispDataS) <> 13 Then 'ALL以外
            S = S & DispFromYFp(DispDataS).ToString & "年"
            S = S & DispFromMFp(DispDataS).ToString & "月　～　"
            S = S & DispToYFp(DispDataS).ToString & "年"
            S = S & DispToMFp(DispDataS).ToString & "月"
        Else
            S = S & "　～　"
            S = S & DispToYFp(DispDataS).ToString & "年"
            S = S & DispToMFp(DispDataS).ToString & "月"
        End If

        S = S & ControlChars.CrLf & "------------------------------------------------------------------" & ControlChars.CrLf
        PrintData = S & PrintData

    End Sub

    Private Sub CB1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB1.SelectedIndexChanged

        ' DispIndex is stored before CB1Edit runs, so CB1Edit works with the new choice. Index 13
        ' is also the one for which the year and month buttons move only the end of the range.
        DispIndex = CB1.SelectedIndex
        Call CB1Edit()

    End Sub

    ''' <summary>
    ''' Moves the period one year later. For any index other than 13 both ends shift, so the range
    ''' keeps its length. At index 13 only the end moves, matching PrintFinalEdit, which prints no
    ''' start for that entry.
    ''' </summary>
    Private Sub btnYUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYUp.Click

        DispToY = DispToY + 1
        lbToY.Text = DispToY.ToString
        If CB1.SelectedIndex <> 13 Then
            DispFromY = DispFromY + 1
            lbFromY.Text = DispFromY.ToString
        End If

    End Sub

    ''' <summary>
    ''' Mirror of the year-up handler, moving one year earlier under the same index 13 rule.
    ''' </summary>
    Private Sub btnYDwn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYDwn.Click

        DispToY = DispToY - 1
        lbToY.Text = DispToY.ToString
        If CB1.SelectedIndex <> 13 Then
            DispFromY = DispFromY - 1
            lbFromY.Text = DispFromY.ToString
        End If

    End Sub

    Private Sub btnMUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMUp.Click


        ' The end month steps forward and wraps from 12 to 1 of the next year, updating the year
        ' label only on a wrap, so year Y month 12 becomes year Y+1 month 1. Unless the index is
        ' 13, the start month steps the same way, so the range length stays fixed.
        DispToM = DispToM + 1
        If DispToM > 12 Then
            DispToY = DispToY + 1
            lbToY.Text = DispToY.ToString
            DispToM = 1
        End If
        lbToM.Text = DispToM.ToString

        If CB1.SelectedIndex <> 13 Then
            DispFromM = DispFromM + 1
            If DispFromM > 12 Then
                DispFromY = DispFromY + 1
                lbFromY.Text = DispFromY.ToString
                DispFromM = 1
            End If
            lbFromM.Text = DispFromM.ToString
        End If

    End Sub

    Private Sub BtnMDwn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMDwn.Click

        ' Reverse of the month-up handler: month 1 wraps to 12 of the previous year, so year Y
        ' month 1 becomes year Y-1 month 12. The start moves too unless the index is 13.
        DispToM = DispToM - 1
        If DispToM < 1 Then
            DispToY = DispToY - 1
            lbToY.Text = DispToY.ToString
            DispToM = 12
        End If
        lbToM.Text = DispToM.ToString

        If CB1.SelectedIndex <> 13 Then
            DispFromM = DispFromM - 1
            If DispFromM < 1 Then
                DispFromY = DispFromY - 1
                lbFromY.Text = DispFromY.ToString
                DispFromM = 12
            End If
            lbFromM.Text = DispFromM.ToString
        End If

    End Sub

    ''' <summary>
    ''' Builds and checks PrintData exactly as preview does, then opens PrintDialog on
    ''' PrintDocument1. It prints only when the user confirms with OK; cancelling leaves PrintData
    ''' built but prints nothing.
    ''' </summary>
    Private Sub 印刷PToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 印刷PToolStripMenuItem.Click

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        Call PrintEdit(", ", ControlChars.CrLf)                 ''変換テーブルの取得

        If DispDataS = 0 Or PrintData = "" Then
            Cursor.Current = Cursors.Default
            Application.DoEvents()
            MsgBox("データは表示されていません。", MsgBoxStyle.OkOnly, "pdmConsole")
            Exit Sub
        End If

        Call PrintFinalEdit()                                   ''最後の編集

        Cursor.Current = Cursors.Default
        Application.DoEvents()

        ' Binding the document first makes the dialog edit PrintDocument1's printer settings,
        ' which Print then uses.
        PrintDialog1.Document = PrintDocument1
        If PrintDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            PrintDocument1.Print()
        End If

    End Sub

    Private Sub プリンタの設定RToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles プリンタの設定RToolStripMenuItem.Click

        ' The page setup dialog starts from PrintDocument1's current defaults, and the result is
        ' copied back only on OK. Cancelling therefore keeps the earlier paper and margin settings
        ' for later printing.
        With PageSetupDialog1
            .Document = PrintDocument1
            .PageSettings = PrintDocument1.DefaultPageSettings
        End With
        If PageSetupDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            PrintDocument1.DefaultPageSettings = PageSetupDialog1.PageSettings
        End If

    End Sub

    ''' <summary>
    ''' Exports the visible grid as tab-separated text. CSVEdit puts a tab both between fields and
    ''' after the fourth field, so each record stays on one line, and PrintFinalEdit adds the same
    ''' header used for printing. After the save dialog the whole string is written in one PrintLine
    ''' call, which ends it with a line break. An exception while opening or writing shows an error
    ''' message rather than reaching the caller.
    ''' </summary>
    Private Sub CSV出力VToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CSV出力VToolStripMenuItem.Click

        Dim ret As Windows.Forms.DialogResult
        Dim FilePath As String
        Dim FileName As String
        Dim FileCount As Integer

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        Call CSVEdit(ControlChars.Tab, ControlChars.Tab)                 ''変換テーブルの取得

        If DispDataS = 0 Or PrintData = "" Then
            Cursor.Current = Cursors.Default
            Application.DoEvents()
            MsgBox("データは表示されていません。", MsgBoxStyle.OkOnly, Title1)
            Exit Sub
        End If

        Call PrintFinalEdit()                                   ''最後の編集

        Cursor.Current = Cursors.Default
        Application.DoEvents()

        With SFD
            .FileName = ""
            .Title = "名前を付けて保存"
            .Filter = "Textﾌｧｲﾙ (*.txt)|*.txt"
            ret = SFD.ShowDialog()

            ' Cancel ends the export with nothing written, and PrintData keeps the built text
            ' until the next build.
            If ret = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If

            FilePath = .FileName
            FileName = New System.IO.DirectoryInfo(.FileName).Name
        End With

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        Try
            ' FreeFile returns a file number not already in use by the VB file functions, so this
            ' export cannot collide with another open file number.
            FileCount = FreeFile()
            ' Output mode: choosing an existing file (and confirming the overwrite) replaces it.
            FileOpen(FileCount, FilePath, OpenMode.Output, OpenAccess.Default)  ''ファイルオープン
            PrintLine(FileCount, PrintData)                                     ''レコード書込み
            FileClose(FileCount)                                                ''ファイルクローズ

            Cursor.Current = Cursors.Default
            Application.DoEvents()
        Catch ex As Exception

            Cursor.Current = Cursors.Default
            Application.DoEvents()
            MsgBox("ファイル出力中にエラーが発生しました。", MsgBoxStyle.OkOnly, Title1)

        End Try

    End Sub

    ''' <summary>
    ''' Walks the same DispCount rows as PrintEdit but writes raw cell text with no padding or
    ''' cutting. DispDataS of 0, an unmatched tab or zero rows leave PrintData empty, which the
    ''' export handler reports. In the Ichiran tab usage time ends each record, while the other four
    ''' tabs append Sw after it, so their records end with one extra separator.
    ''' </summary>
    Private Sub CSVEdit(ByVal Sw As String, ByVal Sw2 As String)

        Dim I As Integer
        Dim J As Integer
        Dim DataGrid As DataGridView

        PrintData = ""

        Select Case DispDataS
            Case 0
                Exit Sub
            Case IchiranDisp
                DataGrid = dgvIchiran
                J = DispCountI
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(0).Value.ToString & Sw  '作業番号
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(1).Value.ToString & Sw  '種別
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(2).Value.ToString & Sw  'ユーザ名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(3).Value.ToString & Sw2  '部署名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(4).Value.ToString & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(5).Value.ToString      '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            Case UserIchiranDisp
                DataGrid = dgvUser
                J = DispCountU
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(0).Value.ToString & Sw  '作業番号
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(1).Value.ToString & Sw  '種別
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(2).Value.ToString & Sw  'ユーザ名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(3).Value.ToString & Sw2  '部署名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(4).Value.ToString & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(5).Value.ToString & Sw  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            Case MachineIchiranDisp
                DataGrid = dgvMachine
                J = DispCountM
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(0).Value.ToString & Sw  '作業番号
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(1).Value.ToString & Sw  '種別
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(2).Value.ToString & Sw  'ユーザ名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(3).Value.ToString & Sw2  '部署名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(4).Value.ToString & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(5).Value.ToString & Sw  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            Case Fdisp
                DataGrid = dgvFile
                J = DispCountF
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(0).Value.ToString & Sw  '作業番号
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(1).Value.ToString & Sw  '種別
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(2).Value.ToString & Sw  'ユーザ名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(3).Value.ToString & Sw2  '部署名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(4).Value.ToString & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(5).Value.ToString & Sw  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
            Case Odisp
                DataGrid = dgvOther
                J = DispCountO
                For I = 1 To J Step 1
                    ''条件：データ件数
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(0).Value.ToString & Sw  '作業番号
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(1).Value.ToString & Sw  '種別
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(2).Value.ToString & Sw  'ユーザ名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(3).Value.ToString & Sw2  '部署名
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(4).Value.ToString & Sw 'ﾌｧｲﾙ名称
                    PrintData = PrintData & DataGrid.Rows(I - 1).Cells(5).Value.ToString & Sw  '使用時間
                    If I <> J Then PrintData = PrintData & ControlChars.CrLf
                Next
                DataGrid = Nothing
        End Select

    End Sub

    ''' <summary>
    ''' Each menu handler from here on opens its dialog modally and closes it once ShowDialog
    ''' returns; nothing on this form is refreshed afterwards.
    ''' </summary>
    Private Sub MenuItemDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemDelete.Click

        frmDelete.ShowDialog()
        frmDelete.Close()

    End Sub

    Private Sub MenuItemWNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemWNo.Click

        frmWno.ShowDialog()
        frmWno.Close()

    End Sub

    Private Sub MenuItemDeleteCondition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemDeleteCondition.Click

        frmTimerSetting.ShowDialog()
        frmTimerSetting.Close()

    End Sub

    Private Sub MenuItemBusyo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemBusyo.Click

        frmBusyo.ShowDialog()
        frmBusyo.Close()

    End Sub

    Private Sub MenuItemMember_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemMember.Click

        ' TEL基準選択（部署単位より）
        MemberEntryF = 1
        ' MemberEntryF is set to 1 before the dialog opens and is not reset here afterward.
        frmMember.ShowDialog()
        frmMember.Close()

    End Sub

    Private Sub バージョン情報AToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles バージョン情報AToolStripMenuItem.Click

        ' Opens the version dialog modally and closes it when ShowDialog returns, like the other
        ' menu handlers.
        frmVersion.ShowDialog()
        frmVersion.Close()

    End Sub

End Class
