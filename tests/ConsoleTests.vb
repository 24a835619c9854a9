Imports System.IO
Imports System.Reflection
Imports Xunit
Imports pdmConsole

''' <summary>pdmConsole's main window, driven as its user does, on a database made from the schema.</summary>
<Collection("programs")>
Public Class ConsoleTests
    Implements IDisposable

    Private ReadOnly Console As frmConsole
    Private ReadOnly ThisMonth As New Date(Now.Year, Now.Month, 1)

    Public Sub New()
        ResetRegistry()
        ResetDatabase()
        Dim rows = {
            (ThisMonth, "first.txt", "suzuki", "PC2", 1),
            (ThisMonth.AddDays(3).AddHours(9), "報告書.docx", "tanaka", "PC1", 1),
            (ThisMonth.AddDays(3).AddHours(10), "", "tanaka", "PC1", 30),
            (ThisMonth.AddSeconds(-1), "prev.txt", "tanaka", "PC1", 1),
            (ThisMonth.AddMonths(1), "next.txt", "suzuki", "PC2", 1)}
        Sql(String.Join(";", rows.Select(Function(r) String.Format("INSERT INTO AccessInfo (dbDateTime, DocumentName, TotalPage, SideOfPaper, UU, MM, PP) VALUES ('{0:yyyy-MM-dd HH:mm:ss}', '{1}', 2, {4}, '{2}', '{3}', 'Printer1')", r.Item1, r.Item2, r.Item3, r.Item4, r.Item5))) &
            ";INSERT INTO UserInfo (UserName, SectionCode) VALUES ('suzuki', 2), ('tanaka', 1)" &
            ";INSERT INTO MachineInfo (MachineName, SectionCode) VALUES ('PC1', 1), ('PC2', 2)" &
            ";INSERT INTO SectionInfo (SectionName, ParentSectionID) VALUES ('総務部', 0), ('経理課', 1)")
        UserAssignKind = 0
        MachineAssignKind = 0
        Console = New frmConsole
        Console.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.Dispose()
    End Sub

    Private Shared Function Rows(grid As DataGridView) As String
        Return String.Join(vbLf, grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(
            Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value))))
    End Function

    Private Function Show(tab As Integer) As List(Of String)
        Console.Tab.SelectedIndex = tab
        Return MessagesOf(Sub() Console.btnReRead.PerformClick())
    End Function

    <Fact>
    Public Sub Starts_with_the_current_month()
        Assert.Equal({Now.Year.ToString, Now.Month.ToString, Now.Year.ToString, Now.Month.ToString},
                     {Console.lbFromY.Text, Console.lbFromM.Text, Console.lbToY.Text, Console.lbToM.Text})
        Assert.Equal("１ヶ月分", Console.CB1.Text)
    End Sub

    <Fact>
    Public Sub The_period_moves_as_CB1_and_the_arrows_say()
        Console.CB1.SelectedIndex = 11
        Dim from = ThisMonth.AddMonths(-11)
        Assert.Equal({from.Year.ToString, from.Month.ToString}, {Console.lbFromY.Text, Console.lbFromM.Text})
        For i = Now.Month To 12
            Console.btnMUp.PerformClick()
        Next
        Assert.Equal({(Now.Year + 1).ToString, "1"}, {Console.lbToY.Text, Console.lbToM.Text})
        from = from.AddMonths(13 - Now.Month)
        Assert.Equal({from.Year.ToString, from.Month.ToString}, {Console.lbFromY.Text, Console.lbFromM.Text})

        Console.CB1.SelectedIndex = 13
        Console.btnYDwn.PerformClick()
        Assert.Equal({"", "", Now.Year.ToString}, {Console.lbFromY.Text, Console.lbFromM.Text, Console.lbToY.Text})
    End Sub

    <Fact>
    Public Sub The_list_shows_exactly_the_months_rows_sorted_as_asked_and_counts_them()
        Dim day = ThisMonth.AddDays(3).ToString("yyyy/MM/dd")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Assert.Equal({"印刷一覧" & vbCrLf & "該当データ数=3"}, Show(0))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(ThisMonth.ToString("yyyy/MM/dd HH:mm:ss") & "|suzuki|PC2|Printer1|first.txt|2" & vbLf &
                     day & " 09:00:00|tanaka|PC1|Printer1|報告書.docx|2" & vbLf &
                     day & " 10:00:00|tanaka|PC1|Printer1||2", Rows(Console.dgvIchiran))

        Console.CB1.SelectedIndex = 13
        Console.chkIUS.Checked = True
        Assert.Equal({"印刷一覧" & vbCrLf & "該当データ数=4"}, Show(0))
        Assert.StartsWith(ThisMonth.ToString("yyyy/MM/dd HH:mm:ss") & "|suzuki", Rows(Console.dgvIchiran))
        Assert.Contains("|tanaka|PC1|Printer1|prev.txt|2", Rows(Console.dgvIchiran).Split(ChrW(10))(1))
    End Sub

    <Fact>
    Public Sub The_file_name_and_other_event_tabs_show_their_rows()
        Console.txtFName.Text = "報告"
        Assert.Equal({"ファイル名指定" & vbCrLf & "該当データ数=1"}, Show(3))
        Assert.EndsWith("|報告書.docx|2", Rows(Console.dgvFile))
        Assert.Equal({"その他" & vbCrLf & "該当データ数=1"}, Show(4))
        Assert.EndsWith(" 10:00:00|tanaka|PC1|Printer1||2", Rows(Console.dgvOther))
    End Sub

    <Fact>
    Public Sub Without_a_user_machine_or_file_name_it_says_so_and_queries_nothing()
        Assert.Equal({"ユーザを指定して下さい。"}, Show(1))
        Assert.Equal({"マシンを指定して下さい。"}, Show(2))
        Console.txtFName.Text = ""
        Assert.Equal({"ファイル名を指定して下さい。"}, Show(3))
        Assert.Equal(0, DispDataS)
    End Sub

    ''' <summary>Picks in the 指定 dialog (kind 1: the name; 2, 3: the section) and presses OK.</summary>
    Private Sub Assign(button As Button, kind As Integer, choice As String)
        Console.Tab.SelectedTab = DirectCast(button.Parent.Parent, TabPage)
        WithDialogs(Sub() button.PerformClick(),
            Sub(f)
                Dim dialog = DirectCast(f, frmAssign)
                dialog.rbName.Checked = kind = 1
                dialog.rbSection.Checked = kind = 2
                dialog.rbSectionAll.Checked = kind = 3
                If kind = 1 Then dialog.cmbName.SelectedItem = choice Else dialog.cmbSection.SelectedItem = choice
                dialog.btnOK.PerformClick()
            End Sub)
    End Sub

    <Fact>
    Public Sub By_user_and_by_machine_list_the_chosen_ones()
        Assign(Console.ButtonUserAssign, 1, "tanaka")
        Assert.Equal("指定種別<指定先>：ユーザ指定<tanaka>", Console.lblUserAssign.Text)
        Assert.Equal({"ユーザ別印刷一覧" & vbCrLf & "該当データ数=2"}, Show(1))
        Assert.DoesNotContain("suzuki", Rows(Console.dgvUser))

        Assign(Console.ButtonMachineAssign, 2, "経理課")
        Assert.Equal("指定種別<指定先>：部署指定<経理課>のみ", Console.lblMachineAssign.Text)
        Assert.Equal({"マシン別印刷一覧" & vbCrLf & "該当データ数=1"}, Show(2))
        Assert.EndsWith("|suzuki|PC2|Printer1|first.txt|2", Rows(Console.dgvMachine))

        Assign(Console.ButtonUserAssign, 3, "総務部")
        Assert.Equal({"ユーザ別印刷一覧" & vbCrLf & "該当データ数=3"}, Show(1))

        Sql("DELETE FROM SectionInfo")
        Assign(Console.ButtonUserAssign, 1, "tanaka")
        Assert.Equal({"ユーザ別印刷一覧" & vbCrLf & "該当データ数=2"}, Show(1))
    End Sub

    <Fact>
    Public Sub Preview_print_and_export_say_so_when_nothing_is_shown()
        For Each item In {Console.プレビューZToolStripMenuItem, Console.印刷PToolStripMenuItem, Console.CSV出力VToolStripMenuItem}
            Assert.Equal({"データは表示されていません。"}, MessagesOf(Sub() item.PerformClick()))
        Next
    End Sub

    <Fact>
    Public Sub Text_export_writes_the_header_and_the_rows_over_the_chosen_file()
        Dim file = Path.Combine(Path.GetTempPath(), "pdm-export.txt")
        IO.File.WriteAllText(file, "前回の出力" & vbCrLf)
        Show(0)
        Dim replace = MessagesOf(Sub() WithDialogs(Sub() Console.CSV出力VToolStripMenuItem.PerformClick(),
            Sub(f)
                If f.AcceptButton Is Nothing Then Exit Sub
                Dim names = Console.SFD.GetType().BaseType.GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance)
                DirectCast(names.GetValue(Console.SFD), ComboBox).Text = file
                f.AcceptButton.PerformClick()
            End Sub), DialogResult.Yes)
        Assert.Single(replace)
        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal("印刷一覧", lines(0))
        Assert.Equal("　　集計期間：" & Now.Year & "年" & Now.Month & "月　～　" & Now.Year & "年" & Now.Month & "月", lines(2))
        Assert.Equal(ThisMonth.ToString("yyyy/MM/dd HH:mm:ss") & vbTab & "suzuki" & vbTab & "PC2" & vbTab & "Printer1" & vbTab & "first.txt" & vbTab & "2", lines(4))
        Assert.Equal(7, lines.Length)
    End Sub

    <Fact>
    Public Sub Print_sends_the_pages_to_the_printer()
        Dim pdfs = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim before = If(Directory.Exists(pdfs), Directory.GetFiles(pdfs).Length, 0)
        Show(0)
        WithDialogs(Sub() Console.印刷PToolStripMenuItem.PerformClick(), Sub(f) f.AcceptButton.PerformClick())
        Assert.True(WaitFor(Function() Directory.Exists(pdfs) AndAlso Directory.GetFiles(pdfs).Length > before, 60))
    End Sub

    <Fact>
    Public Sub Preview_and_page_setup_open_on_the_shown_pages()
        Show(0)
        Dim previewed As Drawing.Printing.PrintDocument = Nothing
        WithDialogs(Sub() Console.プレビューZToolStripMenuItem.PerformClick(),
            Sub(f)
                If TypeOf f Is PreView Then previewed = DirectCast(f, PreView).Document
                f.Close()
            End Sub)
        Assert.Same(Console.PrintDocument1, previewed)
        Assert.StartsWith("印刷一覧", PrintData)
        Dim setup As Form = Nothing
        WithDialogs(Sub() Console.プリンタの設定RToolStripMenuItem.PerformClick(),
            Sub(f)
                setup = f
                f.AcceptButton.PerformClick()
            End Sub)
        Assert.NotNull(setup)
    End Sub

    <Fact>
    Public Sub Help_opens_the_help_page_and_version_shows_the_version()
        Dim bin = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pdm-opener")).FullName
        Dim opened = Path.Combine(bin, "opened")
        File.Delete(opened)
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & opened & vbLf)
        Shell("chmod +x " & bin & "/xdg-open")
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & searchPath)
        Try
            Console.DriveSensorManagementのヘルプToolStripMenuItem.PerformClick()
            Assert.True(WaitFor(Function() File.Exists(opened), 10))
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
        Assert.Equal(CommonData & "/PrintDocumentMonitor/Help/pdmHelp.html", File.ReadAllText(opened).Trim())

        Dim version As String = Nothing
        WithDialogs(Sub() Console.バージョン情報AToolStripMenuItem.PerformClick(),
            Sub(f)
                version = DirectCast(f, frmVersion).lblVersion.Text
                f.AcceptButton.PerformClick()
            End Sub)
        Assert.Contains("Version 1.0.0.0", version)
    End Sub

    <Fact>
    Public Sub Exit_closes_the_window()
        Console.Button1.PerformClick()
        Assert.True(Console.IsDisposed)
    End Sub
End Class
