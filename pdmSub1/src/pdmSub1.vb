''' <summary>
''' The client's status program that pdmWatcher starts: pdmStatus is "0" while it runs; when
''' pdmClientEndRequest sets it to "1", it writes "2" and ends.
''' </summary>
Module pdmSub1
    Private CurReg As String = "SOFTWARE\PrintDocumentMonitor\Setting"
    Private EndRequestSub1 As String = "pdmStatus"

    Public Sub main()
        If UBound(Diagnostics.Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName)) <> 0 Then
            End
        End If
        RegAccess7.SetRegX(CurReg, EndRequestSub1, "0")
        Do Until RegAccess7.GetRegX(CurReg, EndRequestSub1) = "1"
            Threading.Thread.Sleep(1000)
        Loop
        RegAccess7.SetRegX(CurReg, EndRequestSub1, "2")
    End Sub
End Module
