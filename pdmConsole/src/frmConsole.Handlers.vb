' Handles the console form's menu and button events. These open the member and list dialogs, print
' PrintData across pages, import comma-separated files that set real names on UserInfo or
' MachineInfo rows, open the help page, and run the search for the selected tab. Printing keeps
' its place between PrintPage calls in the PrnPosition field and resets it to 0 after the last
' page. Each import opens the file, opens connection cn1, updates one row per usable line, then
' closes the connection and finally the file. The search button sets shared fields (StopSw,
' IMSort, IUSort, SelectSection, AccessInfoTblCount) before calling DataEdit, and reads
' AccessInfoTblCount afterwards for the count it reports.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class frmConsole
    Inherits System.Windows.Forms.Form

    ''' <summary>印刷データ表示位置</summary>
    Dim PrnPosition As Integer

    ''' <summary>
    ''' マシン名表示用の項目登録画面に遷移するイベント
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub マシン登録ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles マシン登録ToolStripMenuItem.Click
        ' MemberEntryF already holds 2 when the modal member dialog runs. ShowDialog returns only
        ' after that dialog is dismissed, and Close is then called on it.
        MemberEntryF = 2
        frmMember.ShowDialog()
        frmMember.Close()
    End Sub

    '印刷・複数ページ印刷
    Private Sub pdoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        ' Each call draws as much of PrintData as fits, starting at PrnPosition, then advances
        ' PrnPosition and sets HasMorePages. For example, with 5000 characters and 1800 fitting
        ' per page, pages start at 0, 1800 and 3600. After the third page PrnPosition is 5000, so
        ' HasMorePages is False and the position returns to 0 for the next job.
        Dim StrFmt As StringFormat
        Dim PrintFont As Font
        Dim PrintRect As RectangleF
        Dim LineCnt As Integer
        Dim PrintLines As Integer '印刷できる行数
        Dim PPS As PageSettings
        Dim TopMargin As Integer '上マージン
        Dim LeftMargin As Integer '左マージン
        Dim PWidth As Integer
        Dim PHeight As Integer
        Dim StrLines As Integer '実際に出力する行数
        Dim CWidth As Integer

        PrintFont = New Font("ＭＳ ゴシック", 10.5F)

        PPS = PrintDocument1.DefaultPageSettings
        ' The printable area is the paper size minus the margins, in hundredths of an inch. A 827
        ' x 1169 sheet with 100 on every side gives a width of 627 and a height of 969.
        PHeight = PPS.PaperSize.Height - PPS.Margins.Top - PPS.Margins.Bottom
        PWidth = PPS.PaperSize.Width - PPS.Margins.Left - PPS.Margins.Right
        LeftMargin = PPS.Margins.Left
        TopMargin = PPS.Margins.Top
        PPS = Nothing
        '印刷できる行数の計算
        If PrintDocument1.DefaultPageSettings.Landscape = True Then
            ' PaperSize reports portrait dimensions, so in landscape the width and height are
            ' swapped through CWidth before the rectangle is built.
            CWidth = PHeight
            PHeight = PWidth
            PWidth = CWidth
        End If
        PrintLines = PHeight / PrintFont.Height

        'PrintRectを印刷範囲とする
        PrintRect = New RectangleF(LeftMargin, TopMargin, PWidth, PHeight)

        ' LineLimit lays out only whole lines, so no clipped line at the bottom is counted as
        ' printed. MeasureString and DrawString share this format, so the measured count matches
        ' what is drawn.
        StrFmt = New StringFormat(StringFormatFlags.LineLimit)

        '出力する行数を計算
        e.Graphics.MeasureString(Mid(PrintData, PrnPosition + 1), PrintFont, _
            New SizeF(PWidth, PHeight), StrFmt, StrLines, LineCnt)

        'PrintWidthの幅、PrintHeightの高さに収まる分だけ文字列を印刷する
        '印刷されなかった残りの文字列を印刷する
        e.Graphics.DrawString(Mid(PrintData, PrnPosition + 1), PrintFont, _
            Brushes.Black, PrintRect, StrFmt)

        ' The fifth MeasureString argument is charactersFitted, so StrLines holds characters, not
        ' lines. PrnPosition therefore counts characters already printed. Mid is 1-based, which is
        ' why the text is taken from PrnPosition + 1.
        PrnPosition = PrnPosition + StrLines

        '印刷されていない文字列があるかどうか調べる
        If PrnPosition < PrintData.Length Then
            'まだ印刷する文字列が残っている時
            'マニュアル：e.HasMorePages プロパティ
            '<<継続するときはTrueをセットする>>
            e.HasMorePages = True
        Else
            '印刷する文字列が残っていない時
            'マニュアル：e.HasMorePages プロパティ
            '<<すべて印刷が終わればFalseをセットする>>
            e.HasMorePages = False
            '印刷位置を初期化
            PrnPosition = 0
        End If
    End Sub

    ''' <summary>
    ''' Reads a user-chosen text file of "UserName,RealName" lines and writes each real name to the
    ''' UserInfo row whose UserName matches. Empty lines, lines with fewer than two fields, and
    ''' lines with an empty first or second field are skipped. Fields after the second are ignored,
    ''' and names with no matching row are skipped silently.
    ''' </summary>
    Private Sub MenuUserRealName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuUserRealName.Click
        Dim DirName, FName As String
        Dim FNo As Integer
        Dim FId As String
        Dim UserId As Integer
        Dim UserCnt As Integer
        Dim SQLSet As String
        Dim SQLStr As String
        Dim IMdata() As String
        Dim wkFRead As String
        Dim wkRealname As String
        Dim I As Integer

        With OFD
            .Title = "ユーザ情報本名登録"
            .FileName = ""
            .InitialDirectory = ApPath
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                FName = OFD.FileName
                DirName = Mid(FName, 1, InStr(FName, New System.IO.DirectoryInfo(OFD.FileName).Name) - 1)
                FNo = FreeFile()
                ' The file is opened before the connection and closed after it. Any False result
                ' from a DBFunctionPdmR call below ends the whole application through End, and
                ' each call passes its own code string.
                FileOpen(FNo, FName, OpenMode.Input)

                If DBFunctionPdmR.DBOpen(DBFunctionPdmR.cn1, DBName, DBPath, "881") = False Then
                    End
                End If

                Try
                    Do Until EOF(FNo)
                        wkFRead = LineInput(FNo)
                        If wkFRead = "" Then
                            Continue Do
                        End If
                        'デリミタでチェックデータを分解
                        IMdata = Split(wkFRead, ",")
                        If IMdata.Length < 2 Then Continue Do
                        If IMdata(0) = "" Or IMdata(1) = "" Then Continue Do

                        If LenB(IMdata(1)) > 64 Then 'バイト数が64を越えるなら
                            'トリムする
                            IMdata(1) = MidB(IMdata(1), 1, 64)
                        End If

                        ' The first condition finds the user by name. Doubling apostrophes keeps a
                        ' name such as O'Neil a literal inside the quoted SQL value.
                        SQLSet = "UserName = '" & IMdata(0).Replace("'", "''") & "'"
                        If DBFunctionPdmR.RecordCountGet(DBFunctionPdmR.cn1, DBFunctionPdmR.cmd1, DBFunctionPdmR.dr1, DBName, "UserInfo", SQLSet, UserCnt, "882") = False Then
                            End
                        End If
                        ' The count check keeps RecordGet and the reader from running for names
                        ' that have no row.
                        If UserCnt > 0 Then
                            UserId = 0
                            If DBFunctionPdmR.RecordGet(DBFunctionPdmR.cn1, DBFunctionPdmR.cmd1, DBFunctionPdmR.dr1, DBName, "UserInfo", SQLSet, UserId, "883") = False Then
                                End
                            End If
                            ' After RecordGet succeeds, column 0 of dr1 is taken as the ID. FId is
                            ' a String, so the integer is converted implicitly.
                            FId = DBFunctionPdmR.dr1.GetInt32(0) 'ID（項目：　ID)
                            ' SQLSet is reused as the update condition, now keyed on the ID
                            ' instead of the name.
                            SQLSet = "UserID = " & FId.ToString
                            If LenB(IMdata(1)) > 64 Then 'バイト数が64を越えるなら
                                'トリムする
                                IMdata(1) = MidB(IMdata(1), 1, 64)
                            End If
                            ' Every apostrophe is dropped from the real name, so "O'Neil" is
                            ' stored as "ONeil". The Replace below then has nothing left to
                            ' double.
                            wkRealname = ""
                            If IMdata(1).Length > 0 Then
                                For I = 1 To IMdata(1).Length
                                    If Mid(IMdata(1), I, 1) <> "'" Then
                                        wkRealname = wkRealname & Mid(IMdata(1), I, 1)
                                    End If
                                Next
                            End If

                            SQLStr = "UserRealName = '" & wkRealname.Replace("'", "''") & "'"
                            ' Each line is updated on its own as soon as it is read.
                            If DBFunctionPdmR.RecordUpdate(DBFunctionPdmR.cn1, DBFunctionPdmR.cmd1, DBFunctionPdmR.dr1, DBName, "UserInfo", SQLSet, SQLStr, "", "884") = False Then
                                End
                            End If
                        End If

                    Loop
                    ' This message shows only when every line was processed. An exception jumps
                    ' past it to the Catch, which tells the user; rows already updated stay changed.
                    MsgBox("登録しました。", , "pdmConsole")
                Catch ex As Exception
                    ' After the error message, execution falls through to close the connection and
                    ' the file, just as on success.
                    MsgBox("登録中にエラーが発生しました。" & vbCrLf & ex.Message, , "pdmConsole")
                End Try
                ' The connection is closed before the file, whether the loop finished or an
                ' exception was caught.
                If DBFunctionPdmR.DBClose(DBFunctionPdmR.cn1, "885") = False Then
                    End
                End If
                FileClose(FNo)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Same import flow against MachineInfo: the lookup is by MachineName, the update is by
    ''' MachineID, and MachineRealName is set. Codes 891 to 895 take the place of the user import's
    ''' codes, and the same skipping, apostrophe stripping and End-on-failure rules apply.
    ''' </summary>
    Private Sub MenuMachineRealName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuMachineRealName.Click
        Dim DirName, FName As String
        Dim FNo As Integer
        Dim FId As String
        Dim MachineId As Integer
        Dim MachineCnt As Integer
        Dim SQLSet As String
        Dim SQLStr As String
        Dim IMdata() As String
        Dim wkFRead As String
        Dim wkRealname As String
        Dim I As Integer

        With OFD
            .Title = "マシン管理名称登録"
            .FileName = ""
            .InitialDirectory = ApPath
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                FName = OFD.FileName
                DirName = Mid(FName, 1, InStr(FName, New System.IO.DirectoryInfo(OFD.FileName).Name) - 1)
                FNo = FreeFile()
                FileOpen(FNo, FName, OpenMode.Input)

                If DBFunctionPdmR.DBOpen(DBFunctionPdmR.cn1, DBName, DBPath, "891") = False Then
                    End
                End If

                Try
                    Do Until EOF(FNo)
                        wkFRead = LineInput(FNo)
                        If wkFRead = "" Then
                            Continue Do
                        End If
                        'デリミタでチェックデータを分解
                        IMdata = Split(wkFRead, ",")
                        If IMdata.Length < 2 Then Continue Do
                        If IMdata(0) = "" Or IMdata(1) = "" Then Continue Do

                        If LenB(IMdata(1)) > 64 Then 'バイト数が64を越えるなら
                            'トリムする
                            IMdata(1) = MidB(IMdata(1), 1, 64)
                        End If

                        ' The machine name is matched literally, with apostrophes doubled as in
                        ' the user import.
                        SQLSet = "MachineName = '" & IMdata(0).Replace("'", "''") & "'"
                        If DBFunctionPdmR.RecordCountGet(DBFunctionPdmR.cn1, DBFunctionPdmR.cmd1, DBFunctionPdmR.dr1, DBName, "MachineInfo", SQLSet, MachineCnt, "892") = False Then
                            End
                        End If
                        If MachineCnt > 0 Then
                            MachineId = 0
                            If DBFunctionPdmR.RecordGet(DBFunctionPdmR.cn1, DBFunctionPdmR.cmd1, DBFunctionPdmR.dr1, DBName, "MachineInfo", SQLSet, MachineId, "893") = False Then
                                End
                            End If
                            FId = DBFunctionPdmR.dr1.GetInt32(0) 'ID（項目：　ID)
                            ' After the lookup, the update condition switches from the name to the
                            ' ID read from column 0 of dr1.
                            SQLSet = "MachineID = " & FId.ToString
                            If LenB(IMdata(1)) > 64 Then 'バイト数が64を越えるなら
                                'トリムする
                                IMdata(1) = MidB(IMdata(1), 1, 64)
                            End If
                            wkRealname = ""
                            If IMdata(1).Length > 0 Then
                                For I = 1 To IMdata(1).Length
                                    If Mid(IMdata(1), I, 1) <> "'" Then
                                        wkRealname = wkRealname & Mid(IMdata(1), I, 1)
                                    End If
                                Next
                            End If
                            SQLStr = "MachineRealName = '" & wkRealname.Replace("'", "''") & "'"
                            If DBFunctionPdmR.RecordUpdate(DBFunctionPdmR.cn1, DBFunctionPdmR.cmd1, DBFunctionPdmR.dr1, DBName, "MachineInfo", SQLSet, SQLStr, "", "894") = False Then
                                End
                            End If
                        End If

                    Loop
                    ' The message is reached only if every line was processed without an
                    ' exception.
                    MsgBox("登録しました。", , "pdmConsole")
                Catch ex As Exception
                    MsgBox("登録中にエラーが発生しました。" & vbCrLf & ex.Message, , "pdmConsole")
                End Try
                If DBFunctionPdmR.DBClose(DBFunctionPdmR.cn1, "895") = False Then
                    End
                End If
                FileClose(FNo)
            End If
        End With
    End Sub

    Private Sub DriveSensorManagementのヘルプToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DriveSensorManagementのヘルプToolStripMenuItem.Click
        ' The help file is looked up under the common application data folder. When ClientInstall
        ' is "Y", the path adds a Console subfolder before Help.
        Dim commonAppData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\PrintDocumentMonitor"
        Dim R As Integer

        If ClientInstall = "Y" Then
            ' A null verb makes ShellExecute use the default action for the file type, and show
            ' command 1 opens the window normally.
            R = ShellExecute(Handle.ToInt32, vbNullString, commonAppData + "\Console\Help\pdmHelp.html", vbNullString, "c:\", 1)
        Else
            R = ShellExecute(Handle.ToInt32, vbNullString, commonAppData + "\Help\pdmHelp.html", vbNullString, "c:\", 1)
        End If
    End Sub

    Private Sub MenuUserList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuUserList.Click
        ' The user and machine list handlers differ only in ListSw: True here, False in the
        ' machine handler. It is set before the modal list opens.
        ListSw = True
        frmList.ShowDialog()
        frmList.Close()
    End Sub

    Private Sub MenuMachineList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuMachineList.Click
        ListSw = False
        frmList.ShowDialog()
        frmList.Close()
    End Sub

    ''' <summary>
    ''' Runs the search for the selected tab and reports how many records were found. StopSw starts
    ''' False and becomes True only in branches that actually query. When the user, machine or file
    ''' name required by a tab is missing, only a prompt is shown.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim SQLSet As String = ""
        Dim SQLStrs As String
        Dim I, J, K As Integer
        Dim f As Boolean

        StopSw = False

        '　選択されたタブからソートのチェックを先に取り込む
        Select Case Tab.SelectedIndex
            Case 0
                '印刷一覧
                StopSw = True
                ' DateSQL fills SQLSet, which is passed to DataEdit together with the query code
                ' and the target display.
                DateSQL(SQLSet)
                SQLStrs = "010"
                AccessInfoTblCount = 0
                IMSort = chkIMS.Checked
                IUSort = chkIUS.Checked
                SelectSection = ""
                ' IMSort, IUSort and SelectSection are set before DataEdit, and AccessInfoTblCount
                ' is zeroed before it, so the count shown afterwards is whatever DataEdit leaves
                ' there.
                DataEdit(SQLSet, SQLStrs, IchiranDisp)
                DispCountI = AccessInfoTblCount
                ' The count is formatted with grouping, so 12345 shows as "12,345" and 0 as "0".
                MsgBox("印刷一覧" & vbCrLf & "該当データ数=" & Format(AccessInfoTblCount, "#,###,##0"), , "pdmConsole")
                Exit Select
            Case 1
                ' A UserAssignKind of 0 means no user is chosen. Kind 3 loops over every section.
                ' Kind 2 uses only SectionInfoTbl(1) and keeps the users whose SectionCode matches
                ' it. Any other nonzero kind runs every user once with SelectSection left empty.
                If UserAssignKind = 0 Then
                    MsgBox("ユーザを指定して下さい。", , "pdmConsole")
                Else
                    StopSw = True
                    IMSort = chkUIMS.Checked
                    IUSort = chkUIUS.Checked
                    AccessInfoTblCount = 0
                    SelectSection = ""
                    K = 1
                    If UserAssignKind = 3 Then
                        ' Example: kind 3 with 2 sections and 5 users. The outer loop runs twice,
                        ' each pass checks all 5 users, and DataEdit runs only for users in that
                        ' section. The count accumulates across every call.
                        K = SectionInfoCnt
                    End If
                    ' With kind 3 and no sections, K is 0, no query runs and a count of 0 is
                    ' reported.
                    If K > 0 Then
                        For I = 1 To K
                            If UserInfoCnt > 0 Then
                                For J = 1 To UserInfoCnt
                                    f = False
                                    If UserAssignKind >= 2 Then
                                        If UserInfoTbl(J).SectionCode = SectionInfoTbl(I).SectionID Then
                                            f = True
                                        End If
                                    Else
                                        f = True
                                    End If
                                    If f Then

                                        SQLUser = UserInfoTbl(J).UserName
                                        ' Users with an empty name are skipped, so they add
                                        ' nothing to the count.
                                        If SQLUser <> "" Then
                                            SQLStrs = "020"
                                            ' DateSQL is rerun for each user before the UU clause
                                            ' is added with apostrophes doubled.
                                            DateSQL(SQLSet)
                                            SQLSet = SQLSet & " AND UU = '" & SQLUser.Replace("'", "''") & "'"
                                            If UserAssignKind >= 2 Then
                                                ' SelectSection carries the current section's name
                                                ' into DataEdit only for the section-based kinds.
                                                SelectSection = SectionInfoTbl(I).SectionName
                                            End If
                                            DataEdit(SQLSet, SQLStrs, UserIchiranDisp)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If

                    DispCountU = AccessInfoTblCount
                    MsgBox("ユーザ別印刷一覧" & vbCrLf & "該当データ数=" & Format(AccessInfoTblCount, "#,###,##0"), , "pdmConsole")
                End If
            Case 2
                'マシン指定か
                If MachineAssignKind = 0 Then
                    MsgBox("マシンを指定して下さい。", , "pdmConsole")
                Else
                    StopSw = True
                    IMSort = chkMIMS.Checked
                    IUSort = chkMIUS.Checked
                    AccessInfoTblCount = 0
                    SelectSection = ""
                    ' The section rules match the user tab, using MachineAssignKind,
                    ' MSectionInfotbl and MachineInfoTbl.
                    K = 1
                    If MachineAssignKind = 3 Then
                        ' Kind 3 loops over MSectionInfoCnt sections. When it is 0, no machine
                        ' query runs.
                        K = MSectionInfoCnt
                    End If
                    If K > 0 Then

                        For I = 1 To K
                            If MachineInfoCnt > 0 Then
                                For J = 1 To MachineInfoCnt
                                    f = False
                                    If MachineAssignKind >= 2 Then
                                        If MachineInfoTbl(J).SectionCode = MSectionInfotbl(I).SectionID Then
                                            f = True
                                        End If
                                    Else
                                        f = True
                                    End If
                                    If f = True Then
                                        ' Machines with an empty name are skipped, as users are on
                                        ' the user tab.
                                        SQLMachine = MachineInfoTbl(J).MachineName
                                        If SQLMachine <> "" Then
                                            SQLStrs = "030"
                                            DateSQL(SQLSet)
                                            SQLSet = SQLSet & " AND MM = '" & SQLMachine.Replace("'", "''") & "'"
                                            If MachineAssignKind >= 2 Then
                                                SelectSection = MSectionInfotbl(I).SectionName
                                            End If
                                            ' Every matching machine adds its results through one
                                            ' DataEdit call, and the total is read afterwards.
                                            DataEdit(SQLSet, SQLStrs, MachineIchiranDisp)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    DispCountM = AccessInfoTblCount
                    MsgBox("マシン別印刷一覧" & vbCrLf & "該当データ数=" & Format(AccessInfoTblCount, "#,###,##0"), , "pdmConsole")
                End If
            Case 3
                'ファイル名指定
                If txtFName.Text = "" Then
                    MsgBox("ファイル名を指定して下さい。", , "pdmConsole")
                Else
                    StopSw = True
                    DateSQL(SQLSet)
                    ' The text is matched anywhere in DocumentName. Only apostrophes are escaped,
                    ' so % and _ typed by the user act as LIKE wildcards.
                    SQLSet = SQLSet & "AND DocumentName like '%" & txtFName.Text.Replace("'", "''") & "%'"
                    SQLStrs = "60"
                    AccessInfoTblCount = 0
                    IMSort = chkFMS.Checked
                    IUSort = chkFUS.Checked
                    SelectSection = ""
                    DataEdit(SQLSet, SQLStrs, Fdisp)
                    DispCountF = AccessInfoTblCount
                    MsgBox("ファイル名指定" & vbCrLf & "該当データ数=" & Format(AccessInfoTblCount, "#,###,##0"), , "pdmConsole")
                End If
            Case 4
                ' This tab needs no selection, so it always runs the query.
                StopSw = True
                DateSQL(SQLSet)
                SQLSet = SQLSet & "AND SideOfPaper >= 30"    'その他
                SQLStrs = "070"
                AccessInfoTblCount = 0
                IMSort = chkOMS.Checked
                IUSort = chkOUS.Checked
                SelectSection = ""
                DataEdit(SQLSet, SQLStrs, Odisp)
                DispCountO = AccessInfoTblCount
                MsgBox("その他" & vbCrLf & "該当データ数=" & Format(AccessInfoTblCount, "#,###,##0"), , "pdmConsole")
        End Select
    End Sub
End Class
