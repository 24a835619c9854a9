Imports System.Data.OleDb

''' <summary>
''' The Utility menu's dialogs share this: a list, the controls laid out in a row under it, and
''' the database reached through DBFunctionPdmR's connection with parameters for the values.
''' </summary>
Public Class frmUtility
    Inherits Form

    Friend Grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private NextLeft As Integer = 12

    Protected Sub Layout(ByVal Title As String, ByVal WithGrid As Boolean, ByVal ParamArray Items() As Control)
        Text = Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(600, If(WithGrid, 340, 70))
        If WithGrid Then
            Grid.SetBounds(12, 12, 576, 280)
            Controls.Add(Grid)
        End If
        For Each Item In Items
            Item.SetBounds(NextLeft, ClientSize.Height - 38, If(TypeOf Item Is Label, 70, If(TypeOf Item Is Button, 80, 110)), 26)
            NextLeft = NextLeft + Item.Width + 6
            Controls.Add(Item)
        Next
    End Sub

    ''' <summary>The rows of the query, each as its columns' values.</summary>
    Protected Shared Function Query(ByVal SQL As String, ByVal ParamArray Values() As Object) As List(Of Object())
        Query = New List(Of Object())
        If Not DBFunctionPdmR.DBOpen(DBFunctionPdmR.cn1, DBName, DBPath, "801") Then Exit Function
        Dim cmd As New OleDbCommand(SQL, DBFunctionPdmR.cn1)
        For Each Value In Values
            cmd.Parameters.AddWithValue("?", Value)
        Next
        Using dr = cmd.ExecuteReader()
            Do While dr.Read()
                Dim Row(dr.FieldCount - 1) As Object
                For I As Integer = 0 To dr.FieldCount - 1
                    Row(I) = If(dr.IsDBNull(I), "", dr.GetValue(I))
                Next
                Query.Add(Row)
            Loop
        End Using
        DBFunctionPdmR.DBClose(DBFunctionPdmR.cn1, "802")
    End Function

    ''' <summary>Runs the statement; returns the number of rows it changed.</summary>
    Protected Shared Function Execute(ByVal SQL As String, ByVal ParamArray Values() As Object) As Integer
        If Not DBFunctionPdmR.DBOpen(DBFunctionPdmR.cn1, DBName, DBPath, "803") Then Return 0
        Dim cmd As New OleDbCommand(SQL, DBFunctionPdmR.cn1)
        For Each Value In Values
            cmd.Parameters.AddWithValue("?", Value)
        Next
        Execute = cmd.ExecuteNonQuery()
        DBFunctionPdmR.DBClose(DBFunctionPdmR.cn1, "804")
    End Function

    ''' <summary>Shows the rows in the list under the headers; the first column (an ID) stays hidden when Hidden.</summary>
    Protected Sub Fill(ByVal Rows As List(Of Object()), ByVal Hidden As Boolean, ByVal ParamArray Headers() As String)
        Grid.Columns.Clear()
        For Each Header In Headers
            Grid.Columns.Add(Header, Header)
        Next
        Grid.Columns(0).Visible = Not Hidden
        For Each Row In Rows
            Grid.Rows.Add(Row)
        Next
    End Sub

    ''' <summary>The IDs (first column) of the chosen rows.</summary>
    Protected Function SelectedIDs() As List(Of Integer)
        Return Grid.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) CInt(r.Cells(0).Value)).ToList()
    End Function
End Class

''' <summary>部署設定: the sections and their parents; a section added at the top or under another, renamed, deleted.</summary>
Public Class frmBusyo
    Inherits frmUtility

    Friend txtName As New TextBox
    Friend cmbParent As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnAdd As New Button With {.Text = "追加"}
    Friend WithEvents btnRename As New Button With {.Text = "名称変更"}
    Friend WithEvents btnDelete As New Button With {.Text = "削除"}
    Private Sections As New List(Of Object())

    Public Sub New()
        Layout("部署設定", True, New Label With {.Text = "部署名"}, txtName, cmbParent, btnAdd, btnRename, btnDelete)
        ReLoad()
    End Sub

    Private Sub ReLoad()
        Sections = Query("SELECT S.SectionID, S.SectionName, P.SectionName FROM SectionInfo S LEFT JOIN SectionInfo P ON S.ParentSectionID = P.SectionID ORDER BY S.SectionID")
        Fill(Sections, True, "ID", "部署名", "上位部署")
        cmbParent.Items.Clear()
        cmbParent.Items.Add("（最上位）")
        cmbParent.Items.AddRange(Sections.Select(Function(s) s(1)).ToArray())
        cmbParent.SelectedIndex = 0
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        If txtName.Text = "" Then Exit Sub
        Dim Parent As Integer = If(cmbParent.SelectedIndex > 0, CInt(Sections(cmbParent.SelectedIndex - 1)(0)), 0)
        Execute("INSERT INTO SectionInfo (SectionName, ParentSectionID, IR, BR) VALUES (?, ?, 0, FALSE)", txtName.Text, Parent)
        ReLoad()
    End Sub

    Private Sub btnRename_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRename.Click
        If txtName.Text = "" Then Exit Sub
        For Each ID In SelectedIDs()
            Execute("UPDATE SectionInfo SET SectionName = ? WHERE SectionID = ?", txtName.Text, ID)
        Next
        ReLoad()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        For Each ID In SelectedIDs()
            Execute("DELETE FROM SectionInfo WHERE SectionID = ?", ID)
        Next
        ReLoad()
    End Sub
End Class

''' <summary>ユーザ登録 / マシン登録 (MemberEntryF 1 / 2): the chosen users (machines) given a section.</summary>
Public Class frmMember
    Inherits frmUtility

    Friend cmbSection As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnSet As New Button With {.Text = "部署設定"}
    Private Sections As List(Of Object())
    Private Table As String

    Public Sub New()
        Table = If(MemberEntryF = 2, "Machine", "User")
        Layout(If(MemberEntryF = 2, "マシン登録", "ユーザ登録"), True, New Label With {.Text = "部署"}, cmbSection, btnSet)
        Sections = Query("SELECT SectionID, SectionName FROM SectionInfo ORDER BY SectionID")
        cmbSection.Items.AddRange(Sections.Select(Function(s) s(1)).ToArray())
        ReLoad()
    End Sub

    Private Sub ReLoad()
        Fill(Query("SELECT I." & Table & "ID, I." & Table & "Name, I." & Table & "RealName, S.SectionName FROM " & Table & "Info I LEFT JOIN SectionInfo S ON I.SectionCode = S.SectionID ORDER BY I." & Table & "Name"),
             True, "ID", If(Table = "User", "ユーザ名", "マシン名"), If(Table = "User", "本名", "管理名称"), "部署")
    End Sub

    Private Sub btnSet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSet.Click
        If cmbSection.SelectedIndex < 0 Then Exit Sub
        For Each ID In SelectedIDs()
            Execute("UPDATE " & Table & "Info SET SectionCode = ? WHERE " & Table & "ID = ?", Sections(cmbSection.SelectedIndex)(0), ID)
        Next
        ReLoad()
    End Sub
End Class

''' <summary>登録ユーザ一覧 / 登録マシン一覧 (ListSw True / False): read-only, with real name and section.</summary>
Public Class frmList
    Inherits frmUtility

    Public Sub New()
        Dim Table As String = If(ListSw, "User", "Machine")
        Layout(If(ListSw, "登録ユーザ一覧", "登録マシン一覧"), True, New Button With {.Text = "閉じる", .DialogResult = DialogResult.OK})
        Fill(Query("SELECT I." & Table & "Name, I." & Table & "RealName, S.SectionName FROM " & Table & "Info I LEFT JOIN SectionInfo S ON I.SectionCode = S.SectionID ORDER BY I." & Table & "Name"),
             False, If(ListSw, "ユーザ名", "マシン名"), If(ListSw, "本名", "管理名称"), "部署")
    End Sub
End Class

''' <summary>データ手動削除: after a confirmation, the rows printed before the first day of the chosen month.</summary>
Public Class frmDelete
    Inherits frmUtility

    Friend nudYear As New NumericUpDown With {.Minimum = 2000, .Maximum = 2100, .Value = Now.Year}
    Friend nudMonth As New NumericUpDown With {.Minimum = 1, .Maximum = 12, .Value = Now.Month}
    Friend WithEvents btnDelete As New Button With {.Text = "削除"}

    Public Sub New()
        Layout("データ手動削除", False, nudYear, New Label With {.Text = "年"}, nudMonth, New Label With {.Text = "月より前"}, btnDelete)
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Dim Limit As New Date(CInt(nudYear.Value), CInt(nudMonth.Value), 1)
        If MsgBox(Format(Limit, "yyyy年M月") & "より前の印刷データを削除します。よろしいですか？", MsgBoxStyle.YesNo, "pdmConsole") <> MsgBoxResult.Yes Then
            Exit Sub
        End If
        MsgBox(Format(Execute("DELETE FROM AccessInfo WHERE dbDateTime < ?", Limit), "#,###,##0") & "件削除しました。", , "pdmConsole")
    End Sub
End Class

''' <summary>データ自動削除稼動条件設定: pdmOldDataCleanUp's hour, day and months kept (RegTimerTime/Day/Month).</summary>
Public Class frmTimerSetting
    Inherits frmUtility

    Friend cmbHour As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend cmbDay As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend nudMonth As New NumericUpDown With {.Minimum = 1, .Maximum = 120}
    Friend WithEvents btnSet As New Button With {.Text = "設定"}

    Public Sub New()
        Layout("データ自動削除稼動条件設定", False, cmbHour, New Label With {.Text = "時"}, cmbDay, nudMonth, New Label With {.Text = "ヶ月保存"}, btnSet)
        cmbHour.Items.AddRange(Enumerable.Range(0, 24).Select(Function(h) CObj(h & "時")).ToArray())
        cmbDay.Items.AddRange(New Object() {"毎日", "日曜日", "月曜日", "火曜日", "水曜日", "木曜日", "金曜日", "土曜日"})
        cmbHour.SelectedIndex = Stored(RegTimerTime, 3)
        cmbDay.SelectedIndex = Stored(RegTimerDay, 2)
        nudMonth.Value = Stored(RegTimerMonth, 12)
    End Sub

    Private Shared Function Stored(ByVal Name As String, ByVal DefaultValue As Integer) As Integer
        RegWk = GetReg(RegKey, Name)
        Return If(RegWk = "", DefaultValue, Integer.Parse(RegWk))
    End Function

    Private Sub btnSet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSet.Click
        SetReg(RegKey, RegTimerTime, CStr(cmbHour.SelectedIndex))
        SetReg(RegKey, RegTimerDay, CStr(cmbDay.SelectedIndex))
        SetReg(RegKey, RegTimerMonth, CStr(nudMonth.Value))
        Close()
    End Sub
End Class

''' <summary>警告表示数変更: the count of rows past which a display warns (WarningNo under the server key).</summary>
Public Class frmWno
    Inherits frmUtility

    Friend nudCount As New NumericUpDown With {.Minimum = 1, .Maximum = 1000000}
    Friend WithEvents btnSet As New Button With {.Text = "設定"}

    Public Sub New()
        Layout("警告表示数変更", False, New Label With {.Text = "警告件数"}, nudCount, btnSet)
        nudCount.Value = WarningNo()
    End Sub

    Private Sub btnSet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSet.Click
        SetReg(RegKey, "WarningNo", CStr(nudCount.Value))
        Close()
    End Sub
End Class
