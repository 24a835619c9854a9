Imports System.IO
Imports System.Reflection
Imports Xunit
Imports pdmConsole

''' <summary>pdmConsole's Utility menu, each dialog opened from the menu as its user does.</summary>
<Collection("programs")>
Public Class UtilityTests
    Implements IDisposable

    Private ReadOnly Console As frmConsole

    Public Sub New()
        ResetRegistry()
        ResetDatabase()
        Sql("INSERT INTO UserInfo (UserName, SectionCode, UserRealName) VALUES ('suzuki', 2, '鈴木'), ('tanaka', 0, 'tanaka');" &
            "INSERT INTO MachineInfo (MachineName, SectionCode) VALUES ('PC1', 0);" &
            "INSERT INTO SectionInfo (SectionName, ParentSectionID) VALUES ('総務部', 0), ('経理課', 1)")
        Console = New frmConsole
        Console.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.Dispose()
    End Sub

    ''' <summary>Clicks the menu item and hands the dialog it opens to the action, then closes it.</summary>
    Private Shared Sub Dialog(Of T As Form)(item As ToolStripMenuItem, action As Action(Of T))
        Dim seen = False
        WithDialogs(Sub() item.PerformClick(),
            Sub(f)
                If TypeOf f Is T Then
                    seen = True
                    action(DirectCast(f, T))
                    f.Close()
                End If
            End Sub)
        Assert.True(seen)
    End Sub

    Private Shared Sub SelectRow(grid As DataGridView, name As String)
        grid.ClearSelection()
        grid.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(1).Value.Equals(name)).Selected = True
    End Sub

    <Fact>
    Public Sub Sections_are_added_at_the_top_or_under_another_renamed_and_deleted()
        Dialog(Of frmBusyo)(Console.MenuItemBusyo,
            Sub(d)
                d.txtName.Text = "営業部"
                d.btnAdd.PerformClick()
                d.txtName.Text = "営業一課"
                d.cmbParent.SelectedItem = "営業部"
                d.btnAdd.PerformClick()
                SelectRow(d.Grid, "経理課")
                d.txtName.Text = "財務課"
                d.btnRename.PerformClick()
                SelectRow(d.Grid, "総務部")
                d.btnDelete.PerformClick()
                Assert.Equal(3, d.Grid.Rows.Count)
            End Sub)
        Assert.Equal("2|財務課|1" & vbLf & "3|営業部|0" & vbLf & "4|営業一課|3", Sql("SELECT SectionID, SectionName, ParentSectionID FROM SectionInfo ORDER BY SectionID"))
    End Sub

    <Fact>
    Public Sub Member_registration_gives_the_chosen_users_and_machines_a_section()
        Dialog(Of frmMember)(Console.MenuItemMember,
            Sub(d)
                SelectRow(d.Grid, "tanaka")
                d.cmbSection.SelectedItem = "総務部"
                d.btnSet.PerformClick()
            End Sub)
        Dialog(Of frmMember)(Console.マシン登録ToolStripMenuItem,
            Sub(d)
                SelectRow(d.Grid, "PC1")
                d.cmbSection.SelectedItem = "経理課"
                d.btnSet.PerformClick()
            End Sub)
        Assert.Equal("suzuki|2" & vbLf & "tanaka|1", Sql("SELECT UserName, SectionCode FROM UserInfo ORDER BY UserName"))
        Assert.Equal("PC1|2", Sql("SELECT MachineName, SectionCode FROM MachineInfo"))
    End Sub

    <Fact>
    Public Sub Real_name_import_sets_the_names_that_exist_and_passes_over_the_rest()
        Dim csv = Path.Combine(Path.GetTempPath(), "pdm-names.csv")
        File.WriteAllLines(csv, {"tanaka,田中 太郎", "", "nocomma", ",空", "suzuki,", "unknown,誰か", "tanaka2,O'Brien"})
        Sql("INSERT INTO UserInfo (UserName, SectionCode) VALUES ('tanaka2', 0)")
        Dim messages = MessagesOf(
            Sub()
                WithDialogs(Sub() Console.MenuUserRealName.PerformClick(),
                    Sub(f)
                        If f.AcceptButton Is Nothing Then Exit Sub
                        Dim names = Console.OFD.GetType().BaseType.GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance)
                        DirectCast(names.GetValue(Console.OFD), ComboBox).Text = csv
                        f.AcceptButton.PerformClick()
                    End Sub)
            End Sub)
        Assert.Equal({"登録しました。"}, messages)
        Assert.Equal("suzuki|鈴木" & vbLf & "tanaka|田中 太郎" & vbLf & "tanaka2|OBrien", Sql("SELECT UserName, UserRealName FROM UserInfo ORDER BY UserName"))
    End Sub

    <Fact>
    Public Sub The_lists_show_names_real_names_and_sections()
        ListSw = True
        Dialog(Of frmList)(Console.MenuUserList,
            Sub(d) Assert.Equal({"suzuki|鈴木|経理課", "tanaka|tanaka|"},
                                d.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value)))))
        Dialog(Of frmList)(Console.MenuMachineList, Sub(d) Assert.Equal("PC1", d.Grid.Rows(0).Cells(0).Value))
    End Sub

    <Fact>
    Public Sub Manual_delete_removes_the_rows_before_the_month_after_a_confirmation()
        Sql("INSERT INTO AccessInfo (dbDateTime, UU) VALUES ('2025-03-31 23:59:59', 'a'), ('2025-04-01 00:00:00', 'b')")
        For Each answer In {DialogResult.No, DialogResult.Yes}
            Dim messages As List(Of String) = Nothing
            Dialog(Of frmDelete)(Console.MenuItemDelete,
                Sub(d)
                    d.nudYear.Value = 2025
                    d.nudMonth.Value = 4
                    messages = MessagesOf(Sub() d.btnDelete.PerformClick(), answer)
                End Sub)
            If answer = DialogResult.No Then
                Assert.Single(messages)
                Assert.Equal("2", Sql("SELECT COUNT(*) FROM AccessInfo"))
            Else
                Assert.Equal("1件削除しました。", messages(1))
                Assert.Equal("b", Sql("SELECT UU FROM AccessInfo"))
            End If
        Next
    End Sub

    <Fact>
    Public Sub Clean_up_conditions_show_the_defaults_and_are_saved_where_the_clean_up_reads_them()
        Dialog(Of frmTimerSetting)(Console.MenuItemDeleteCondition,
            Sub(d)
                Assert.Equal({3, 2, 12}, {d.cmbHour.SelectedIndex, d.cmbDay.SelectedIndex, CInt(d.nudMonth.Value)})
                d.cmbHour.SelectedIndex = 22
                d.cmbDay.SelectedItem = "毎日"
                d.nudMonth.Value = 6
                d.btnSet.PerformClick()
            End Sub)
        Assert.Equal({"22", "0", "6"}, {GetReg(ServerKey, "RegTimerTime"), GetReg(ServerKey, "RegTimerDay"), GetReg(ServerKey, "RegTimerMonth")})
    End Sub

    <Fact>
    Public Sub A_display_past_the_warning_count_warns_once_and_shows_every_row()
        Dim day = New Date(Now.Year, Now.Month, 1).ToString("yyyy-MM-dd")
        Sql("INSERT INTO AccessInfo (dbDateTime, UU, DocumentName, TotalPage) VALUES ('" & day & " 01:00:00', 'a', 'x', 1), ('" & day & " 02:00:00', 'b', 'y', 1), ('" & day & " 03:00:00', 'c', 'z', 1)")
        Dialog(Of frmWno)(Console.MenuItemWNo,
            Sub(d)
                d.nudCount.Value = 2
                d.btnSet.PerformClick()
            End Sub)
        Assert.Equal("2", GetReg(ServerKey, "WarningNo"))
        Assert.Equal({"表示データ数が警告表示数(2件)を越えました。", "印刷一覧" & vbCrLf & "該当データ数=3"}, MessagesOf(Sub() Console.btnReRead.PerformClick()))
        Assert.Equal(3, Console.dgvIchiran.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
    End Sub
End Class
