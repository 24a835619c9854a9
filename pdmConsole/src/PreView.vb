''' <summary>プレビュー: the print preview of the pages that 印刷 prints (the console's PrintDocument1).</summary>
Public Class PreView
    Inherits PrintPreviewDialog

    Public Sub New()
        Document = Application.OpenForms.OfType(Of frmConsole)().First().PrintDocument1
        WindowState = FormWindowState.Maximized
    End Sub
End Class

''' <summary>バージョン情報: the program's name and version, and OK.</summary>
Public Class frmVersion
    Inherits Form

    Friend lblVersion As New Label
    Friend btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}

    Public Sub New()
        Text = "バージョン情報"
        ClientSize = New Size(320, 110)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        lblVersion.Text = "Print Document Monitor Console" & vbCrLf & "Version " & My.Application.Info.Version.ToString
        lblVersion.SetBounds(20, 15, 280, 40)
        btnOK.SetBounds(120, 70, 80, 26)
        Controls.AddRange(New Control() {lblVersion, btnOK})
        AcceptButton = btnOK
    End Sub
End Class
