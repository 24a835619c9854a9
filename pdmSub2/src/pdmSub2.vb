' Runs as a single-instance background loop that watches for pdmWatcher.exe and relaunches it
' after it has been gone for a set number of passes. Each pass first honours the EndRequestSub2
' registry flag. It then either stamps LogDSFmt when the watcher is first missed or, KickLoop
' passes later and only if the watcher is still absent, calls InspectLog and then ProcessFork.
' InspectLog writes the record to the registry and waits for pdmSub3.exe. ProcessAliveCheck is the
' shared name lookup for every liveness test.
Option Strict Off
Option Explicit On

Module pdmSub2
    ''' <summary>
    ''' Registry value name private to this process; Main resets it to "0" before ending, so the
    ''' next start is not stopped at once.
    ''' </summary>
    Dim EndRequestSub2 As String = "EndRequestSub2"
    ''' <summary>
    ''' GetProcessesByName includes this process, so the upper bound is 0 only when it is the sole
    ''' copy; any other result ends the process before the loop starts.
    ''' </summary>
    Public Sub main()
        Dim reader As New System.Configuration.AppSettingsReader
        Dim ProcessID As Integer
        Dim ExeName As String
        '----------------------------------
        '　　重複起動を防止する記述
        '----------------------------------
        If UBound(Diagnostics.Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName)) <> 0 Then
            End
        End If
        ' Defaults stay in place if a setting is missing or fails to parse; a bad EndIntvl also
        ' skips reading KickLoop, which then stays 10.
        EndIntvl = 3
        KickLoop = 10
        Try
            Configwk = reader.GetValue("EndIntvl", Type.GetType("System.String")).ToString
            EndIntvl = Integer.Parse(Configwk)
            Configwk = reader.GetValue("KickLoop", Type.GetType("System.String")).ToString
            KickLoop = Integer.Parse(Configwk)
        Catch ex As Exception
        End Try
        Dim IntWK As Integer
        ' Either value out of range resets both: EndIntvl 5 with KickLoop 20 gives 100, so 3 and
        ' 10 are used.
        IntWK = EndIntvl * KickLoop
        If (IntWK < 15) Or (IntWK > 60) Then
            EndIntvl = 3
            KickLoop = 10
        End If
        ' pdmWatcher.exe and pdmSub3.exe are both expected in this program's own folder.
        ApPath = System.Windows.Forms.Application.StartupPath
        ExeName = ApPath & "\pdmWatcher.exe"
        UserName = Environment.UserName
        MachineName = Environment.MachineName
        DSLoopCnt = 0
        DSEndFlag = False
' The loop never returns; it leaves only through End.
StartPoint: ' ----------------------------------------   Loop Point

        '終了要求レジストリのチェック
        RegWk = RegAccess7.GetReg(RegKey, EndRequestSub2)
        If RegWk = "1" Then
            RegAccess7.SetReg(RegKey, EndRequestSub2, "0")
            End '自身を終了する
        ElseIf RegWk = "" Then  'First Time
            RegAccess7.SetReg(RegKey, EndRequestSub2, "0")
        End If

        If DSEndFlag = True Then
            'true: Sub3起動中、再起動が出来るまで待つ.
            DSLoopCnt = DSLoopCnt + 1
            ' If the watcher has come back by itself by now, no record is sent and the flags
            ' reset.
            If DSLoopCnt >= KickLoop Then
                If ProcessAliveCheck("pdmWatcher.exe", "pdmWatcher.exe".Length, ProcessID) = False Then
                    DSLoopCnt = 0
                    InspectLog(LogDSFmt)
                    'Check Watcher Status  ----------------------------------
                    ProceedFlag = True
                    ' The end flags are read again here because InspectLog can block for as long
                    ' as pdmSub3 runs.
                    If RegAccess7.GetReg(RegKey, EndRequestSub2) = "1" Then
                        ProceedFlag = False
                    ElseIf RegAccess7.GetReg(RegKey, EndRequest) = "1" Then
                        ProceedFlag = False
                    End If
                    If ProceedFlag = True Then
                        RegAccess7.SetReg(RegKey, RegUrgency, RegUrgency)
                        ProcessFork(True, ExeName, "pdmWatcher.exe")
                        ProceedFlag = False
                    End If
                    '---------------------------------------------
                End If
                ' Reset whether or not a restart happened, so a watcher that is still missing is
                ' stamped afresh on the next pass and the wait repeats.
                DSEndFlag = False
                DSLoopCnt = 0
            End If
        Else
            If Not ProcessAliveCheck("pdmWatcher.exe", "pdmWatcher.exe".Length, ProcessID) Then
                DSEndFlag = True
                DSLoopCnt = 0
                WkNow = Now

                LogDSFmt.JobId = "0"
                LogDSFmt.wYear = Format(WkNow.Year, "0000")
                LogDSFmt.wMonth = Format(WkNow.Month, "00")
                LogDSFmt.wDay = Format(WkNow.Day, "00")
                LogDSFmt.wHour = Format(WkNow.Hour, "00")
                LogDSFmt.wMinute = Format(WkNow.Minute, "00")
                LogDSFmt.wSecond = Format(WkNow.Second, "00")
                LogDSFmt.wMilliSecond = Format(WkNow.Millisecond, "000")
                LogDSFmt.PrinterName = ""
                LogDSFmt.MachineName = MachineName
                LogDSFmt.UserName = UserName
                LogDSFmt.DocumentName = ""
                LogDSFmt.TotalPage = "0"
                LogDSFmt.PagePrinted = "0"
                LogDSFmt.Copies = "0"
                LogDSFmt.DocumentBytes = "0"
                LogDSFmt.TotalBytes = "0"
                LogDSFmt.SheetOfPaper = "0"
                LogDSFmt.SideOfPaper = "30"

            End If
        End If
        ' Each pass lasts at least EndIntvl seconds, which sets the time scale of the KickLoop
        ' count.
        Threading.Thread.Sleep(EndIntvl * 1000) 'Seconds
        GoTo StartPoint
    End Sub
    ''' <summary>
    ''' LogData is a ByVal structure, so the truncation below changes only this copy and leaves
    ''' LogDSFmt untouched.
    ''' </summary>
    Public Sub InspectLog(ByVal LogData As LogFmt_STR)

        ProceedFlag = True
        If RegAccess7.GetReg(RegKey, EndRequestSub2) = "1" Then
            ProceedFlag = False
        ElseIf RegAccess7.GetReg(RegKey, EndRequest) = "1" Then
            ProceedFlag = False
        End If

        If ProceedFlag Then

            Try

                ' Names longer than 32 by LenB are cut with MidB to their first 32.
                If LenB(LogData.UserName) > 32 Then
                    LogData.UserName = MidB(LogData.UserName, 1, 32)
                End If
                If LenB(LogData.MachineName) > 32 Then
                    LogData.MachineName = MidB(LogData.MachineName, 1, 32)
                End If

                ClientParam = "0" & vbTab _
                           & LogData.wYear & vbTab _
                           & LogData.wMonth & vbTab _
                           & LogData.wDay & vbTab _
                           & LogData.wHour & vbTab _
                           & LogData.wMinute & vbTab _
                           & LogData.wSecond & vbTab _
                           & LogData.wMilliSecond & vbTab & vbTab _
                           & LogData.MachineName & vbTab _
                           & LogData.UserName & vbTab & vbTab _
                           & LogData.TotalPage & vbTab _
                           & LogData.PagePrinted & vbTab _
                           & LogData.Copies & vbTab _
                           & LogData.DocumentBytes & vbTab _
                           & LogData.TotalBytes & vbTab _
                           & LogData.SheetOfPaper & vbTab _
                           & LogData.SideOfPaper
                RegAccess7.SetReg(RegKey, RegClientParam, ClientParam)

                ExeString = ApPath & "\pdmSub3.exe"
                ' Blocks the whole loop until pdmSub3 exits; any exception, such as a missing exe,
                ' is swallowed, and Main still goes on to relaunch the watcher.
                Dim ps As Process = Process.Start(ExeString)
                ps.WaitForExit()
            Catch ex As Exception
            End Try

        End If
        ProceedFlag = False

    End Sub

    ''' <summary>
    ''' Drops the last four characters to get the process name, e.g. "pdmWatcher.exe" with length 14
    ''' becomes "pdmWatcher". It returns True on the first match and passes its Id back through
    ''' ProcessID; on no match, ProcessID keeps its prior value.
    ''' </summary>
    Function ProcessAliveCheck(ByRef myName As String, ByVal ExeLength As Integer, ByRef ProcessID As Integer) As Boolean
        Dim es As Process
        Dim procs As Process() = System.Diagnostics.Process.GetProcessesByName(Mid(myName, 1, ExeLength - 4))
        ProcessAliveCheck = False
        For Each es In procs
            If es.ProcessName = Mid(myName, 1, ExeLength - 4) Then
                ProcessID = es.Id
                ProcessAliveCheck = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Fork True starts ExePath, and False kills the process found by name. Returns at once if the
    ''' process is already in the wanted state.
    ''' </summary>
    Sub ProcessFork(ByVal Fork As Boolean, ByVal ExePath As String, ByVal ExeName As String)
        Dim ProcessID As Integer
        ' This call also fills ProcessID, which the kill branch uses.
        If ProcessAliveCheck(ExeName, ExeName.Length, ProcessID) = Fork Then
            Exit Sub
        End If
        If Fork Then
            Dim ps As Process = Process.Start(ExePath)
        Else 'Kill
            ' A failure to find or kill the process jumps straight to the polling below.
            On Error GoTo GoOut
            Dim ps As Process = Process.GetProcessById(ProcessID)
            ps.Kill()
        End If
GoOut:
        Dim timercnt As Integer
        ' Polls up to 10 times at 100 ms, about one second, and returns silently whether or not
        ' the wanted state was reached.
        For timercnt = 1 To 10
            If ProcessAliveCheck(ExeName, ExeName.Length, ProcessID) = Fork Then
                Exit Sub
            End If
            Threading.Thread.Sleep(100) '.1 Second
        Next
    End Sub
End Module
