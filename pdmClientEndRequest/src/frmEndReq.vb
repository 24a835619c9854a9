' Writes an end-request flag for each of pdmWatcher, pdmSub2 and pdmSub1, then waits until none
' shows a pending request, deletes the flags and server settings, and terminates. On load it sets
' 1 for a running process, or 0 (2 for pdmSub1) for one that is absent. Timer1 polls the flags,
' and Timer2 then does the cleanup.
Imports System.Diagnostics.Process
Imports System.Windows.Forms
Imports System.Configuration
Public Class frmEndReq

    ''' <summary>
    ''' The pdmSub1 flag is named pdmStatus and is kept under CurReg through SetRegX/GetRegX, not
    ''' under DataArea.RegKey.
    ''' </summary>
    Private EndRequestSub1 As String = "pdmStatus"
    Private EndRequestSub2 As String = "EndRequestSub2"
    Private ProcID As Integer
    Private CurReg As String = "SOFTWARE\PrintDocumentMonitor\Setting"

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(My.Forms.frmEndReq)
    End Sub

    ''' <summary>
    ''' GetProcessesByName includes this process, so UBound is 0 for a lone copy; a second instance
    ''' sees 1 and stops before writing any flag.
    ''' </summary>
    Private Sub frmEndReq_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '他起動時終了
        If UBound(Diagnostics.Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName)) <> 0 Then
            End
        End If

        'アプリケーション起動パス
        ApPath = Application.StartupPath

        ' Centres the label: form width 300 and label width 120 give Left (300-120)/2 = 90.
        Label1.Left = (Me.Width - Label1.Width) / 2

        'pdmWatcherを監視
        If ProcessAliveCheck("pdmWatcher.exe", "pdmWatcher.exe".Length, ProcID) Then
            'EndRequestに1をセット
            RegAccess7.SetReg(DataArea.RegKey, DataArea.EndRequest, "1")
        Else
            '発動していないのであればイグジットする。が、リクエスト有で残っていることもあるので
            'EndRequestに0をセット
            RegAccess7.SetReg(DataArea.RegKey, DataArea.EndRequest, "0")
        End If

        'Sub2を監視
        If ProcessAliveCheck("pdmSub2.exe", "pdmSub2.exe".Length, ProcID) Then
            'EndRequestに1をセット
            RegAccess7.SetReg(DataArea.RegKey, EndRequestSub2, "1")
        Else
            '発動していないのであればイグジットする。が、リクエスト有で残っていることもあるので
            'EndRequestに0をセット
            RegAccess7.SetReg(DataArea.RegKey, EndRequestSub2, "0")
        End If

        'Status(pdmSub1)を監視
        If ProcessAliveCheck("pdmSub1.exe", "pdmSub1.exe".Length, ProcID) Then
            'EndRequestに1をセット
            RegAccess7.SetRegX(CurReg, EndRequestSub1, "1")
        Else
            '発動していないのであればイグジットする。が、リクエスト有で残っていることもあるので
            'EndRequestに2をセット
            RegAccess7.SetRegX(CurReg, EndRequestSub1, "2")
        End If

        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Proceeds once EndRequest is not 1, pdmStatus is neither 0 nor 1, and EndRequestSub2 is not
    ''' 1; the values written for absent processes already pass. And does not short-circuit, so
    ''' every read runs each tick.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        'EndRequest監視
        If RegAccess7.GetReg(DataArea.RegKey, DataArea.EndRequest) <> "1" _
            And RegAccess7.GetRegX(CurReg, EndRequestSub1) <> "0" _
            And RegAccess7.GetRegX(CurReg, EndRequestSub1) <> "1" _
            And RegAccess7.GetReg(DataArea.RegKey, EndRequestSub2) <> "1" _
            Then
            Timer1.Enabled = False
            Label1.Text = "pdmWatcherを終了しました。"
            Label1.Left = (Me.Width - Label1.Width) / 2
            Timer2.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' End stops the process right after the deletions, so this tick runs only once.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        RegAccess7.DeleteReg(DataArea.RegKey, DataArea.EndRequest)
        RegAccess7.DeleteReg(DataArea.RegKey, EndRequestSub2)
        RegAccess7.DeleteReg(DataArea.RegKey, DataArea.RegMode)
        RegAccess7.DeleteReg(DataArea.RegKey, DataArea.RegIP)
        RegAccess7.DeleteReg(DataArea.RegKey, DataArea.RegPort)
        RegAccess7.DeleteRegX(CurReg, EndRequestSub1)
        End
    End Sub

    ''' <summary>
    ''' Drops the last four characters before the lookup, so pdmWatcher.exe (length 14) becomes
    ''' pdmWatcher. ProcessID is set only on an exact match; an ExeLength under 4 makes Mid throw.
    ''' </summary>
    Public Function ProcessAliveCheck(ByRef myName As String, ByVal ExeLength As Integer, ByRef ProcessID As Integer) As Boolean
        Dim myProcess As System.Diagnostics.Process
        Dim myProc() As Process = System.Diagnostics.Process.GetProcessesByName(Mid(myName, 1, ExeLength - 4))
        ProcessAliveCheck = False
        For Each myProcess In myProc
            If myProcess.ProcessName = Mid(myName, 1, ExeLength - 4) Then
                ProcessID = myProcess.Id
                ProcessAliveCheck = True
                Exit For
            End If
        Next
    End Function
End Class
