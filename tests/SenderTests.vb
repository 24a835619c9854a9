Imports System.IO
Imports Xunit

''' <summary>pdmSub3: the record in ClientParameter appended to the work file and sent per Mode.</summary>
<Collection("programs")>
Public Class SenderTests
    Implements IDisposable

    Private Shared ReadOnly WorkFile As String = Path.Combine(CommonData, "PrintDocumentMonitor/Client/Work_SendData_" & Environment.UserName)
    ''' <summary>Each server start listens on a port of its own: a port that a server closed stays taken for a while.</summary>
    Private Shared port As Integer = 49440

    Public Sub New()
        ResetRegistry()
        ResetDatabase()
        File.Delete(WorkFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll()
        File.Delete(WorkFile)
    End Sub

    Friend Shared Function Record(document As String, Optional side As String = "1", Optional minute As String = "20") As String
        Return String.Join(vbTab, "5", "2026", "10", "01", "08", minute, "30", "250", "Printer1", "PC1", "user1", document, "1", "1", "1", "10", "20", "9", side)
    End Function

    Friend Shared Sub StartServer()
        port += 1
        SetReg(ClientKey, "PortNo", CStr(port))
        SetReg(ServerKey, "PortNo", CStr(port))
        Start("pdmRetriever")
        Threading.Thread.Sleep(3000)
    End Sub

    Private Shared Sub Send(record As String)
        SetReg(ClientKey, "ClientParameter", record)
        Assert.True(Start("pdmSub3").WaitForExit(30000))
        Assert.Equal("", GetReg(ClientKey, "ClientParameter"))
    End Sub

    Private Shared Function Documents() As String
        Return Sql("SELECT DocumentName FROM AccessInfo ORDER BY DocumentName")
    End Function

    <Fact>
    Public Sub Online_the_record_lands_in_the_database_and_the_base_moves()
        SetReg(ClientKey, "Mode", "Online")
        StartServer()
        Send(Record("a.txt"))
        Assert.Equal("a.txt", Documents())
        Assert.False(File.Exists(WorkFile))
        Assert.Equal("20261001", GetReg(UserKey, "BaseDate"))
        Assert.Equal("082030", GetReg(UserKey, "BaseTime"))
        Assert.Equal("250", GetReg(UserKey, "BaseSeqNo"))
    End Sub

    <Fact>
    Public Sub Without_the_server_it_goes_Offline_keeps_the_records_and_sends_them_after_the_interval()
        SetReg(ClientKey, "Mode", "Online")
        SetReg(ClientKey, "PortNo", "49439")
        Send(Record("a.txt"))
        Assert.Equal("Offline", GetReg(ClientKey, "Mode"))
        Assert.Equal("1", GetReg(UserKey, "ErrFlag"))
        Assert.NotEqual("", GetReg(UserKey, "ErrTime"))

        StartServer()
        Send(Record("""b"".txt"))
        Assert.Equal(2, File.ReadAllLines(WorkFile).Length)
        Assert.Equal("", Documents())

        SetReg(UserKey, "ErrTime", Now.AddMinutes(-2).ToString)
        Send(Record("c.txt"))
        Assert.Equal("""b"".txt" & vbLf & "a.txt" & vbLf & "c.txt", Documents())
        Assert.False(File.Exists(WorkFile))
        Assert.Equal("Online", GetReg(ClientKey, "Mode"))
        Assert.Equal("0", GetReg(UserKey, "ErrFlag"))
    End Sub

    <Fact>
    Public Sub Local_is_the_default_and_keeps_the_records()
        Send(Record("a.txt"))
        Send(Record("b.txt"))
        Assert.Equal("Local", GetReg(ClientKey, "Mode"))
        Assert.Equal({Record("a.txt"), Record("b.txt")}, File.ReadAllLines(WorkFile))
    End Sub

    <Fact>
    Public Sub An_event_record_leaves_the_base_alone()
        Send(Record("", "30"))
        Assert.Equal("", GetReg(UserKey, "BaseDate"))
        Assert.Equal(1, File.ReadAllLines(WorkFile).Length)
    End Sub
End Class
