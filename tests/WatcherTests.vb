Imports System.IO
Imports Xunit

''' <summary>pdmWatcher with pdmSub1, pdmSub2 and pdmSub3: the print log's new records handed on.</summary>
<Collection("programs")>
Public Class WatcherTests
    Implements IDisposable

    Private Shared ReadOnly Folder As String = Path.Combine(CommonData, "PrintDocumentMonitor/Client")
    Private Shared ReadOnly PrintLog As String = Path.Combine(Folder, "PrintData_" & Environment.UserName & ".dp1")
    Private Shared ReadOnly WorkFile As String = Path.Combine(Folder, "Work_SendData_" & Environment.UserName)

    Public Sub New()
        ResetRegistry()
        ResetDatabase()
        File.Delete(PrintLog)
        File.Delete(WorkFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll()
    End Sub

    ''' <summary>A print-log line stamped at t; 17 fields leave out SheetOfPaper and SideOfPaper.</summary>
    Private Shared Function Line(t As Date, document As String, Optional fields As Integer = 19) As String
        Dim all = {"1", t.ToString("yyyy"), t.ToString("MM"), t.ToString("dd"), t.ToString("HH"), t.ToString("mm"), t.ToString("ss"), t.ToString("fff"),
                   "Printer1", "\\PC1", Environment.UserName, document, "2", "2", "1", "100", "200", "9", "1"}
        Return String.Join(vbTab, all.Take(fields)) & vbCrLf
    End Function

    Private Shared Sub SetBase(t As Date)
        SetReg(UserKey, "BaseDate", t.ToString("yyyyMMdd"))
        SetReg(UserKey, "BaseTime", t.ToString("HHmmss"))
        SetReg(UserKey, "BaseSeqNo", "0")
    End Sub

    Private Shared Function Work() As String
        Return If(File.Exists(WorkFile), File.ReadAllText(WorkFile), "")
    End Function

    <Fact>
    Public Sub Watcher_prunes_the_log_starts_its_helpers_and_sends_each_new_record_to_the_server()
        SenderTests.StartServer()
        SetReg(ClientKey, "Mode", "Online")
        SetBase(Now.AddHours(-2))
        File.WriteAllText(PrintLog, Line(Now.AddDays(-11), "stale.doc") & Line(Now.AddHours(-3), "before-base.doc") &
                          Line(Now.AddHours(-1), "at-start.doc") & Line(Now.AddHours(1), "future.doc"))
        Start("pdmWatcher")
        Assert.True(WaitFor(Function() Sql("SELECT DocumentName FROM AccessInfo") = "at-start.doc", 30), Sql("SELECT DocumentName FROM AccessInfo"))
        Assert.True(WaitFor(Function() Running("pdmSub2") AndAlso Running("pdmSub1"), 10))
        Assert.DoesNotContain("stale.doc", File.ReadAllText(PrintLog))
        Threading.Thread.Sleep(3000) ' the watch begins once the start's records are handed on

        File.AppendAllText(PrintLog, Line(Now.AddMinutes(-90), "older.doc") & Line(Now, "short.doc", 17))
        Assert.True(WaitFor(Function() Sql("SELECT COUNT(*) FROM AccessInfo") = "2", 30), Work())
        Threading.Thread.Sleep(2000)
        Assert.Equal("at-start.doc|Printer1|PC1|9|1" & vbLf & "short.doc|Printer1|PC1|0|1",
                     Sql("SELECT DocumentName, PP, MM, SheetOfPaper, SideOfPaper FROM AccessInfo ORDER BY dbDateTime"))
    End Sub

    <Fact>
    Public Sub Watcher_keeps_old_lines_when_Urgency_is_set_and_clears_it()
        SetReg(ClientKey, "Urgency", "Urgency")
        File.WriteAllText(PrintLog, Line(Now.AddDays(-11), "stale.doc"))
        Start("pdmWatcher")
        Assert.True(WaitFor(Function() GetReg(ClientKey, "Urgency") = "", 20))
        Assert.Contains("stale.doc", File.ReadAllText(PrintLog))
    End Sub

    <Fact>
    Public Sub Sub2_records_the_outage_and_starts_the_watcher_again()
        Start("pdmWatcher")
        Assert.True(WaitFor(Function() Running("pdmSub2"), 20))
        Threading.Thread.Sleep(2000)
        For Each p In Process.GetProcessesByName("pdmWatcher")
            p.Kill()
            p.WaitForExit()
        Next
        Assert.True(WaitFor(Function() Running("pdmWatcher"), 60), "not restarted")
        Assert.Matches("^0\t.*\t30\r\n$", Work())
    End Sub

    <Fact>
    Public Sub EndRequest_ends_the_watcher_Sub2_and_Sub1_and_the_watcher_records_its_end()
        Start("pdmWatcher")
        Assert.True(WaitFor(Function() Running("pdmSub2") AndAlso Running("pdmSub1"), 20))
        Threading.Thread.Sleep(2000)
        Assert.True(Start("pdmClientEndRequest").WaitForExit(60000))
        Assert.False(Running("pdmWatcher") Or Running("pdmSub2") Or Running("pdmSub1"))
        Assert.Matches("^0\t.*\t60\r\n$", Work())
        Assert.Equal("", GetReg(ClientKey, "EndRequest"))
    End Sub

    <Fact>
    Public Sub Sub1_runs_with_status_0_and_ends_on_1_with_2()
        Dim p = Start("pdmSub1")
        Assert.True(WaitFor(Function() pdmSub2.RegAccess7.GetRegX(SettingKey, "pdmStatus") = "0", 20))
        pdmSub2.RegAccess7.SetRegX(SettingKey, "pdmStatus", "1")
        Assert.True(p.WaitForExit(20000))
        Assert.Equal("2", pdmSub2.RegAccess7.GetRegX(SettingKey, "pdmStatus"))
    End Sub
End Class
