Imports System.IO

''' <summary>
''' pdmWatcher's loop, out of sight: when the print log (or its VirtualStore copy) changes it runs
''' FileContentsCheck; every EndIntvl seconds it checks EndRequest and, on "1", records the
''' watcher's end (SideOfPaper 60) through InspectLog, sets EndRequest back to "0" and closes.
''' </summary>
Public Class frmWatcher
    Inherits Form

    Private WithEvents EndTimer As New Timer
    Private WithEvents WatcherX As FileSystemWatcher
    Private WithEvents WatcherV As FileSystemWatcher

    Public Sub New()
        ShowInTaskbar = False
        FormBorderStyle = FormBorderStyle.None
        Opacity = 0
        EndTimer.Interval = DataArea.EndIntvl * 1000
        EndTimer.Start()
        WatcherX = LogWatcher(WatcherData.TargetDirectoryX, WatcherData.TargetFileNameX)
        If WatcherData.TargetDirectoryV <> "" AndAlso Directory.Exists(WatcherData.TargetDirectoryV) Then
            WatcherV = LogWatcher(WatcherData.TargetDirectoryV, WatcherData.TargetFileNameV)
        End If
    End Sub

    Private Function LogWatcher(ByVal Dir As String, ByVal FileName As String) As FileSystemWatcher
        LogWatcher = New FileSystemWatcher(Dir, FileName)
        LogWatcher.NotifyFilter = NotifyFilters.LastWrite Or NotifyFilters.Size Or NotifyFilters.FileName
        LogWatcher.SynchronizingObject = Me
        LogWatcher.EnableRaisingEvents = True
    End Function

    Private Sub frmWatcher_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Hide()
    End Sub

    Private Sub WatcherX_Changed(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles WatcherX.Changed, WatcherX.Created
        CheckLog(WatcherData.TargetFilePathX, WatcherData.TargetFileNameX, WatcherData.CopyFilePathX, WatcherData.TargetDirectoryX)
    End Sub

    Private Sub WatcherV_Changed(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles WatcherV.Changed, WatcherV.Created
        CheckLog(WatcherData.TargetFilePathV, WatcherData.TargetFileNameV, WatcherData.CopyFilePathV, WatcherData.TargetDirectoryV)
    End Sub

    Private Sub CheckLog(ByVal FilePath As String, ByVal FileName As String, ByVal CopyPath As String, ByVal Dir As String)
        DataArea.TargetFilePath = FilePath
        DataArea.TargetFileName = FileName
        DataArea.CopyFilePath = CopyPath
        DataArea.TargetDirectory = Dir
        If File.Exists(FilePath) Then
            FileContentsCheck()
        End If
    End Sub

    Private Sub EndTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles EndTimer.Tick
        If RegAccess7.GetReg(DataArea.RegKey, DataArea.EndRequest) <> "1" Then
            Exit Sub
        End If
        EndTimer.Stop()
        DataArea.EndFlag = True
        Do While DataArea.ProceedFlag
            Threading.Thread.Sleep(100)
        Loop

        '終了の記録
        DataArea.WkNow = Now
        Dim LogEnd As DataArea.LogFmt_STR
        LogEnd.JobId = "0"
        LogEnd.wYear = Format(DataArea.WkNow.Year, "0000")
        LogEnd.wMonth = Format(DataArea.WkNow.Month, "00")
        LogEnd.wDay = Format(DataArea.WkNow.Day, "00")
        LogEnd.wHour = Format(DataArea.WkNow.Hour, "00")
        LogEnd.wMinute = Format(DataArea.WkNow.Minute, "00")
        LogEnd.wSecond = Format(DataArea.WkNow.Second, "00")
        LogEnd.wMilliSecond = Format(DataArea.WkNow.Millisecond, "000")
        LogEnd.PrinterName = ""
        LogEnd.MachineName = DataArea.MachineName
        LogEnd.UserName = DataArea.UserName
        LogEnd.DocumentName = ""
        LogEnd.TotalPage = "0"
        LogEnd.PagePrinted = "0"
        LogEnd.Copies = "0"
        LogEnd.DocumentBytes = "0"
        LogEnd.TotalBytes = "0"
        LogEnd.SheetOfPaper = "0"
        LogEnd.SideOfPaper = "60"
        InspectLog(LogEnd)

        RegAccess7.SetReg(DataArea.RegKey, DataArea.EndRequest, "0")
        Close()
    End Sub
End Class
