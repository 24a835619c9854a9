Imports System.Data.OleDb

''' <summary>
''' ユーザ指定 / マシン指定: one user (machine), one section only, or a section and all sections
''' under it, chosen from UserInfo (MachineInfo) and SectionInfo. OK fills the tables that the
''' console's lists read; Cancel changes nothing.
''' </summary>
Public Class frmAssign
    Inherits Form

    Private ReadOnly Machine As Boolean
    Private Names As New List(Of KeyValuePair(Of String, Integer))  '名前と部署コード
    Private Sections As New List(Of SectionInfo_STR)
    Friend WithEvents rbName As New RadioButton
    Friend WithEvents rbSection As New RadioButton With {.Text = "部署指定（その部署のみ）"}
    Friend WithEvents rbSectionAll As New RadioButton With {.Text = "部署指定（その部署以下全て）"}
    Friend cmbName As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend cmbSection As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnOK As New Button With {.Text = "OK"}
    Friend btnCancel As New Button With {.Text = "キャンセル", .DialogResult = DialogResult.Cancel}

    Protected Sub New(ByVal Machine As Boolean)
        Me.Machine = Machine
        Text = If(Machine, "マシン指定", "ユーザ指定")
        rbName.Text = If(Machine, "マシン指定", "ユーザ指定")
        rbName.Checked = True
        ClientSize = New Size(360, 190)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        Dim Y As Integer = 10
        For Each c As Control In New Control() {rbName, cmbName, rbSection, rbSectionAll, cmbSection}
            c.SetBounds(12, Y, 330, 22)
            Y = Y + 28
            Controls.Add(c)
        Next
        btnOK.SetBounds(170, 155, 80, 26)
        btnCancel.SetBounds(260, 155, 80, 26)
        Controls.AddRange(New Control() {btnOK, btnCancel})
        CancelButton = btnCancel
    End Sub

    Private Sub frmAssign_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Names.Clear()
        Sections.Clear()
        If Not DBFunctionPdmR.DBOpen(DBFunctionPdmR.cn1, DBName, DBPath, "701") Then Exit Sub
        Dim cmd As New OleDbCommand(If(Machine, "SELECT MachineName, SectionCode FROM MachineInfo ORDER BY MachineName", "SELECT UserName, SectionCode FROM UserInfo ORDER BY UserName"), DBFunctionPdmR.cn1)
        Using dr = cmd.ExecuteReader()
            Do While dr.Read()
                Names.Add(New KeyValuePair(Of String, Integer)(dr.GetString(0), If(dr.IsDBNull(1), 0, dr.GetInt32(1))))
            Loop
        End Using
        cmd = New OleDbCommand("SELECT SectionID, SectionName, ParentSectionID FROM SectionInfo ORDER BY SectionID", DBFunctionPdmR.cn1)
        Using dr = cmd.ExecuteReader()
            Do While dr.Read()
                Dim Section As New SectionInfo_STR
                Section.SectionID = dr.GetInt32(0)
                Section.SectionName = dr.GetString(1)
                Section.ParentSectionID = If(dr.IsDBNull(2), 0, dr.GetInt32(2))
                Sections.Add(Section)
            Loop
        End Using
        DBFunctionPdmR.DBClose(DBFunctionPdmR.cn1, "702")
        cmbName.Items.AddRange(Names.Select(Function(n) n.Key).ToArray())
        cmbSection.Items.AddRange(Sections.Select(Function(s) s.SectionName).ToArray())
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim Kind As Integer = If(rbName.Checked, 1, If(rbSection.Checked, 2, 3))
        If Kind = 1 And cmbName.SelectedIndex < 0 Or Kind > 1 And cmbSection.SelectedIndex < 0 Then
            MsgBox(If(Kind = 1, rbName.Text, "部署") & "を選択して下さい。", , "pdmConsole")
            Exit Sub
        End If

        '指定先の部署(種別3はその下の部署も)
        Dim Chosen As New List(Of SectionInfo_STR)
        If Kind = 1 Then
            Chosen.AddRange(Sections)
        Else
            Chosen.Add(Sections(cmbSection.SelectedIndex))
            For I As Integer = 0 To If(Kind = 3, Integer.MaxValue, -1)
                If I >= Chosen.Count Then Exit For
                Dim Parent As Integer = Chosen(I).SectionID
                Chosen.AddRange(Sections.Where(Function(s) s.ParentSectionID = Parent And s.SectionID <> Parent))
            Next
        End If
        Dim SectionTbl(Chosen.Count) As SectionInfo_STR
        Chosen.CopyTo(SectionTbl, 1)

        '指定先のユーザ(マシン)：種別1は選んだ１件、種別2,3は全件
        Dim Picked As List(Of KeyValuePair(Of String, Integer)) = If(Kind = 1, Names.GetRange(cmbName.SelectedIndex, 1), Names)
        If Machine Then
            MachineAssignKind = Kind
            MSectionInfotbl = SectionTbl
            MSectionInfoCnt = Chosen.Count
            ReDim MachineInfoTbl(Picked.Count)
            MachineInfoCnt = Picked.Count
            For I As Integer = 1 To Picked.Count
                MachineInfoTbl(I).MachineName = Picked(I - 1).Key
                MachineInfoTbl(I).SectionCode = Picked(I - 1).Value
            Next
        Else
            UserAssignKind = Kind
            SectionInfoTbl = SectionTbl
            SectionInfoCnt = Chosen.Count
            ReDim UserInfoTbl(Picked.Count)
            UserInfoCnt = Picked.Count
            For I As Integer = 1 To Picked.Count
                UserInfoTbl(I).UserName = Picked(I - 1).Key
                UserInfoTbl(I).SectionCode = Picked(I - 1).Value
            Next
        End If
        DialogResult = DialogResult.OK
    End Sub
End Class

Public Class frmUserAssign
    Inherits frmAssign
    Public Sub New()
        MyBase.New(False)
    End Sub
End Class

Public Class frmMachineAssign
    Inherits frmAssign
    Public Sub New()
        MyBase.New(True)
    End Sub
End Class
