Public Class frmInit
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If txtIP.Text = "" Then
            MsgBox("IPアドレス又はホスト名の指定が正しくありません。", , "pdmClientInit")
            Exit Sub
        Else
            IP = txtIP.Text
        End If

        ' IsNumeric accepts text such as "1.5", which Integer.TryParse then rejects, leaving i at
        ' 0, so the range check below still catches it.
        If txtPort.Text = "" Or IsNumeric(txtPort.Text) = False Then
            MsgBox("ポート番号の指定が正しくありません。", , "pdmClientInit")
            Exit Sub
        Else
            Port = txtPort.Text
        End If

        Dim i As Integer
        Integer.TryParse(Port, i)

        ' For example, 70000 parses but fails the 1 to 65535 test; only the Else branch acts.
        If 1 <= i And i <= 65535 Then
        Else
            MsgBox("ポート番号の範囲が正しくありません。", , "pdmClientInit")
            Exit Sub
        End If


        ' Load will display Local, but this check rejects it, so Local cannot be saved from this
        ' form.
        If cmbMode.Text <> "Online" And cmbMode.Text <> "Offline" Then
            MsgBox("モードの指定が正しくありません。", , "pdmClientInit")
            Exit Sub
        Else
            Mode = cmbMode.Text
        End If

        'Registry設定
        SetReg(RegKey, RegIP, IP)
        SetReg(RegKey, RegMode, Mode)
        SetReg(RegKey, RegPort, Port)


        Dim SubKey As String = "SOFTWARE\PrintDocumentMonitor\Setting"
        Dim Name As String = "pdmStatus"
        Dim EndRequestSub2 As String = "EndRequestSub2"
        DeleteReg(RegKey, EndRequest)
        DeleteReg(RegKey, EndRequestSub2)

        DeleteRegX(SubKey, Name)
        ' Set before Me.Close so that FormClosed, which Close raises, skips writing the defaults.
        SetFlag = True

        Me.Close()
    End Sub

    Private Sub frmInit_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If SetFlag = False Then
            SetReg(RegKey, RegMode, "Online")
            SetReg(RegKey, RegIP, "127.0.0.1")
            SetReg(RegKey, RegPort, "49400")
            Dim SubKey As String = "SOFTWARE\PrintDocumentMonitor\Setting"
            Dim Name As String = "pdmStatus"
            Dim EndRequestSub2 As String = "EndRequestSub2"
            DeleteReg(RegKey, EndRequest)
            DeleteReg(RegKey, EndRequestSub2)

            DeleteRegX(SubKey, Name)
        End If
    End Sub

    Private Sub frmInit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtIP.Text = IP
        Me.txtPort.Text = Port
        ' Any other stored mode, including Nothing, falls back to Online in both the shared
        ' variable and the combo box.
        If Mode = "Online" Or Mode = "Offline" Or Mode = "Local" Then
            cmbMode.Text = Mode
        Else
            Mode = "Online"
            cmbMode.Text = Mode
        End If
    End Sub

End Class
