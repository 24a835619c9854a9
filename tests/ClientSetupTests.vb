Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>pdmClientInit, pdmClientEndRequest and pdmSub2.</summary>
<Collection("programs")>
Public Class ClientSetupTests
    Implements IDisposable

    Public Sub New()
        ResetRegistry()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll()
    End Sub

    <Fact>
    Public Sub ClientInit_opens_with_the_ini_values_and_saves_what_it_shows()
        Dim ini = Path.Combine(CommonData, "PrintDocumentMonitor/Client/pdmClientInit.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(ini))
        File.WriteAllText(ini, "[PDMCLIENTINIT]" & vbCrLf & "pdmMode=Offline" & vbCrLf & "pdmIPAddress=localhost" & vbCrLf & "pdmPortNo=50123" & vbCrLf)
        Try
            Dim p = Start("pdmClientInit")
            ClickWindow("設定")
            Assert.True(p.WaitForExit(10000))
        Finally
            File.Delete(ini)
        End Try
        Assert.Equal("Offline", GetReg(ClientKey, "Mode"))
        Assert.Equal("localhost", GetReg(ClientKey, "IPAddress"))
        Assert.Equal("50123", GetReg(ClientKey, "PortNo"))
    End Sub

    Private Function InitForm(mode As String, ip As String, port As String) As pdmClientInit.frmInit
        pdmClientInit.pdmClientInit.Mode = "Online"
        pdmClientInit.DataArea.IP = "localhost"
        pdmClientInit.DataArea.Port = "49400"
        pdmClientInit.pdmClientInit.SetFlag = False
        Dim form As New pdmClientInit.frmInit
        form.Show()
        form.cmbMode.Text = mode
        form.txtIP.Text = ip
        form.txtPort.Text = port
        Return form
    End Function

    <Theory>
    <InlineData("Online", "", "49400", "IPアドレス又はホスト名の指定が正しくありません。")>
    <InlineData("Online", "localhost", "abc", "ポート番号の指定が正しくありません。")>
    <InlineData("Online", "localhost", "65536", "ポート番号の範囲が正しくありません。")>
    <InlineData("Local", "localhost", "49400", "モードの指定が正しくありません。")>
    Public Sub ClientInit_refuses_a_wrong_setting_and_saves_nothing(mode As String, ip As String, port As String, message As String)
        Dim form = InitForm(mode, ip, port)
        Dim shown = MessagesOf(Sub() form.Button2.PerformClick())
        Assert.Equal({message}, shown)
        Assert.True(form.Visible)
        Assert.Equal("", GetReg(ClientKey, "IPAddress"))
        Assert.Equal("", GetReg(ClientKey, "Mode"))
        Assert.Equal("", GetReg(ClientKey, "PortNo"))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ClientInit_saves_all_three_and_closing_unsaved_writes_the_defaults()
        Dim form = InitForm("Offline", "pdm-server", "50000")
        Assert.Empty(MessagesOf(Sub() form.Button2.PerformClick()))
        Assert.Equal("Offline", GetReg(ClientKey, "Mode"))
        Assert.Equal("pdm-server", GetReg(ClientKey, "IPAddress"))
        Assert.Equal("50000", GetReg(ClientKey, "PortNo"))

        form = InitForm("Offline", "pdm-server", "50000")
        form.Close()
        Assert.Equal("Online", GetReg(ClientKey, "Mode"))
        Assert.Equal("127.0.0.1", GetReg(ClientKey, "IPAddress"))
        Assert.Equal("49400", GetReg(ClientKey, "PortNo"))
    End Sub

    <Fact>
    Public Sub Sub2_runs_once_and_ends_on_its_request_leaving_it_0()
        Dim p = Start("pdmSub2")
        Assert.True(WaitFor(Function() GetReg(ClientKey, "EndRequestSub2") = "0", 20))
        Dim second = Start("pdmSub2")
        Assert.True(second.WaitForExit(20000))
        Assert.False(p.HasExited)
        SetReg(ClientKey, "EndRequestSub2", "1")
        Assert.True(p.WaitForExit(20000))
        Assert.Equal("0", GetReg(ClientKey, "EndRequestSub2"))
    End Sub

    <Fact>
    Public Sub EndRequest_stops_Sub2_then_clears_the_client_settings()
        SetReg(ClientKey, "Mode", "Online")
        SetReg(ClientKey, "IPAddress", "localhost")
        SetReg(ClientKey, "PortNo", "49400")
        Dim sub2 = Start("pdmSub2")
        Assert.True(WaitFor(Function() GetReg(ClientKey, "EndRequestSub2") = "0", 20))
        Dim dialog = Start("pdmClientEndRequest")
        Assert.True(WaitFor(Function() GetReg(ClientKey, "EndRequestSub2") = "1", 20))
        Assert.True(sub2.WaitForExit(20000))
        Assert.True(dialog.WaitForExit(20000))
        For Each name In {"EndRequest", "EndRequestSub2", "Mode", "IPAddress", "PortNo"}
            Assert.Equal("", GetReg(ClientKey, name))
        Next
        Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingKey)?.GetValue("pdmStatus"))
    End Sub
End Class
