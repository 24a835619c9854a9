' Runs a per-user print-record watcher. It reads tab-separated print records from data files and
' passes each new one to pdmSub3. main allows only one running copy and resets the shared DataArea
' flags. It then builds the data file paths, adding a VirtualStore set when the OS major version
' is high enough, prunes old records unless an urgency flag is set, seeds a base timestamp in the
' registry and starts two helper programs. Next it forwards pending records and hands control to
' frmWatcher's message loop. FileContentsCheck and InspectLog forward records one at a time. The
' forwarding works by writing a record into a registry value and running pdmSub3 until it exits.
' All state moves through shared DataArea and WatcherData fields, so RegPath, TargetFilePath and
' CopyFilePath must be set before FileContentsCheck runs.
Imports System.Environment
Imports System.Security.Permissions
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Text.Encoding
Imports System.Diagnostics
Imports System.Threading
Imports System.Runtime.InteropServices

Module pdmWatcher
    ''' <summary>
    ''' STAThread puts the main thread in a single-threaded apartment, which Windows Forms needs
    ''' before Application.Run shows frmWatcher.
    ''' </summary>
    <STAThread()> _
    Public Sub main()

        'アプリケーションの設定情報の取得
        Dim AppReader As New System.Configuration.AppSettingsReader

        'プロセス再起動チェック
        Dim procCnt As Integer
        Dim myProcess As Process
        Dim myProcessNA As String

        myProcess = process.GetCurrentProcess()
        myProcessNA = myProcess.ProcessName
        Dim myProcessArray() As Process
        myProcessArray = process.GetProcessesByName(myProcessNA)
        ' GetProcessesByName lists every process with this program's name, the current one
        ' included, so UBound is 0 only when this is the sole copy; a second copy sees UBound 1
        ' and ends here before touching any shared state.
        procCnt = UBound(myProcessArray, 1)
        If procCnt <> 0 Then
            End
        End If

        'データエリアの初期化
        DataArea.WatchFlag = False
        ' Each start clears the end and error flags and zeroes both loop counters; WatchFlag
        ' becomes true only after all start-up checks below have run.
        DataArea.DSEndFlag = False
        DataArea.DSLoopCnt = 0
        DataArea.DSSEndFlag = False
        DataArea.DSSLoopCnt = 0
        DataArea.EndFlag = False
        DataArea.ProceedFlag = False
        DataArea.WkFlag = False
        DataArea.SendErrFlag = False

        ' ApPath is where pdmSub1, pdmSub2 and pdmSub3 are looked for, so they must sit beside
        ' this program.
        DataArea.ApPath = Application.StartupPath

        ' An empty EndRequest value is seeded with "0"; FileContentsCheck and InspectLog skip
        ' forwarding only when it reads "1".
        DataArea.RegWk = RegAccess7.GetReg(DataArea.RegKey, DataArea.EndRequest)
        If DataArea.RegWk = "" Then
            DataArea.RegWk = "0"
            RegAccess7.SetReg(DataArea.RegKey, DataArea.EndRequest, DataArea.RegWk)
        End If

        DataArea.UserName = Environment.UserName
        DataArea.MachineName = Environment.MachineName

        ' The X paths point at the shared application-data folder, and the data file and temp copy
        ' names both carry the user name, so each user has a separate pair.
        WatcherData.TargetDirectoryX = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) _
            + "\PrintDocumentMonitor\Client"
        WatcherData.TargetFilePathX = WatcherData.TargetDirectoryX + "\PrintData_" + DataArea.UserName + ".dp1"
        WatcherData.TargetFileNameX = "PrintData_" + DataArea.UserName + ".dp1"
        WatcherData.CopyFilePathX = _
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) _
            + "\PrintDocumentMonitor\Client\Temp_SendData_" + DataArea.UserName
        ' Only the major version number is kept, for the comparison with Above6 below.
        WatcherData.OSVersion = Environment.OSVersion.Version.Major

        WatcherData.TargetDirectoryV = ""
        WatcherData.TargetFilePathV = ""
        WatcherData.TargetFileNameV = ""
        WatcherData.CopyFilePathV = ""

        ' From that major version on, the per-user VirtualStore folder is watched as well, through
        ' its own V paths; below it the V paths stay empty, and the empty TargetFilePathV makes
        ' the pruning step pass it by.
        If WatcherData.OSVersion >= WatcherData.Above6 Then
            WatcherData.TargetDirectoryV = "C:\Users\" + DataArea.UserName + "\AppData\Local\VirtualStore" _
                + "\ProgramData\PrintDocumentMonitor\Client"
            WatcherData.TargetFilePathV = WatcherData.TargetDirectoryV + "\PrintData_" + DataArea.UserName + ".dp1"
            WatcherData.TargetFileNameV = "PrintData_" + DataArea.UserName + ".dp1"
            WatcherData.CopyFilePathV = _
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) _
                + "\PrintDocumentMonitor\Client\Temp_SendDataV_" + DataArea.UserName
        End If

        DataArea.Urgency = ""
        DataArea.UrgencyV = ""
        ' A failed registry read leaves Urgency empty, which is treated as no urgency flag.
        Try
            DataArea.Urgency = RegAccess7.GetReg(DataArea.RegKey, DataArea.RegUrgency)
            DataArea.UrgencyV = DataArea.Urgency
        Catch ex As Exception
        End Try

        ' When the value is "Urgency" it is cleared and both data files are left untouched this
        ' run; otherwise each existing data file is pruned by OldDataDelete before any record is
        ' forwarded.
        If DataArea.Urgency = "Urgency" Then
            RegAccess7.SetReg(DataArea.RegKey, DataArea.RegUrgency, "")
        Else
            If WatcherData.TargetFilePathX <> "" Then
                If System.IO.File.Exists(WatcherData.TargetFilePathX) Then
                    'ファイル削除
                    OldDataDelete(WatcherData.TargetFilePathX)
                End If
            End If
            If WatcherData.TargetFilePathV <> "" Then
                If System.IO.File.Exists(WatcherData.TargetFilePathV) Then
                    'ファイル削除
                    OldDataDelete(WatcherData.TargetFilePathV)
                End If
            End If
        End If

        'BaseDate
        DataArea.RegPath = "Software\PrintDocumentMonitor\Client\" + DataArea.UserName
        ' RegPath and RegPathV hold the same per-user key; the base values are written under both
        ' the X and the V value names so the two sets start equal.
        DataArea.RegPathV = "Software\PrintDocumentMonitor\Client\" + DataArea.UserName
        DataArea.RegWk = RegAccess7.GetReg(DataArea.RegPath, DataArea.RegBaseDate)
        ' The base timestamp is seeded only when none is stored: date as yyyymmdd, time as hhmmss,
        ' sequence 0. At 9:05:07 BaseTime is 90507, stored as "090507" by the six-digit format, so
        ' records stamped at or before this moment fail the base check in FileContentsCheck.
        If DataArea.RegWk = "" Then
            DataArea.BaseNow = Now()
            DataArea.BaseDate = _
                DataArea.BaseNow.Year * 10000 + DataArea.BaseNow.Month * 100 + DataArea.BaseNow.Day
            DataArea.BaseTime = _
                DataArea.BaseNow.Hour * 10000 + DataArea.BaseNow.Minute * 100 + DataArea.BaseNow.Second
            DataArea.BaseSeqNo = 0

            DataArea.RegWk = _
                Format(DataArea.BaseDate, "00000000")
            RegAccess7.SetReg(DataArea.RegPath, DataArea.RegBaseDate, DataArea.RegWk)
            RegAccess7.SetReg(DataArea.RegPathV, DataArea.RegBaseDateV, DataArea.RegWk)

            DataArea.RegWk = _
                Format(DataArea.BaseTime, "000000")
            RegAccess7.SetReg(DataArea.RegPath, DataArea.RegBaseTime, DataArea.RegWk)
            RegAccess7.SetReg(DataArea.RegPathV, DataArea.RegBaseTimeV, DataArea.RegWk)

            DataArea.RegWk = _
                Format(DataArea.BaseSeqNo, "000")
            RegAccess7.SetReg(DataArea.RegPath, DataArea.RegBaseSeqNo, DataArea.RegWk)
            RegAccess7.SetReg(DataArea.RegPathV, DataArea.RegBaseSeqNoV, DataArea.RegWk)
        End If

        'アプリケーション設定
        DataArea.EndIntvl = 3
        DataArea.KickLoop = 10
        Dim InputVolume As Integer
        Try
            DataArea.Configwk = AppReader.GetValue("EndIntvl", Type.GetType("System.String")).ToString()
            DataArea.EndIntvl = Integer.Parse(DataArea.Configwk)
            DataArea.Configwk = AppReader.GetValue("KickLoop", Type.GetType("System.String")).ToString()
            DataArea.KickLoop = Integer.Parse(DataArea.Configwk)
        Catch ex As Exception
        End Try
        InputVolume = DataArea.EndIntvl * DataArea.KickLoop
        ' The product of the two settings must lie from 15 to 60, else both revert to 3 and 10
        ' (product 30). For example EndIntvl 2 with KickLoop 5 gives 10, below the range, so both
        ' are reset.
        If InputVolume < 15 Or InputVolume > 60 Then
            DataArea.EndIntvl = 3
            DataArea.KickLoop = 10
        End If

        '通報対象／送信対象プロセスの存在チェック
        DataArea.Sub2Path = DataArea.ApPath + "\pdmSub2.exe"
        ' pdmSub2 is started before pdmSub1, each only if no process of that name is already
        ' running; ProcessFork then waits up to about one second for each to appear.
        ProcessFork(True, DataArea.Sub2Path, "pdmSub2.exe")
        DataArea.Sub1Path = DataArea.ApPath + "\pdmSub1.exe"
        ProcessFork(True, DataArea.Sub1Path, "pdmSub1.exe")

        'ファイルコンテンツのチェック
        DataArea.TargetFilePath = WatcherData.TargetFilePathX
        DataArea.TargetFileName = WatcherData.TargetFileNameX
        DataArea.CopyFilePath = WatcherData.CopyFilePathX
        DataArea.TargetDirectory = WatcherData.TargetDirectoryX
        DataArea.LastLogoffTarget = RegAccess7.GetReg(DataArea.RegKey, DataArea.RegLastLogoffTarget)
        ' When the last run recorded a different X data file, that file is processed once under
        ' its own recorded registry key, still using the current copy path. The current file and
        ' key are then restored, so records left in the previously recorded file are still
        ' forwarded.
        If DataArea.LastLogoffTarget <> "" Then
            If DataArea.TargetFilePath <> DataArea.LastLogoffTarget Then
                DataArea.LastRegPath = RegAccess7.GetReg(DataArea.RegKey, DataArea.RegLastRegPath)
                If DataArea.LastRegPath <> "" Then
                    Dim Wk_RegPath2 As String
                    Dim Wk_Target2 As String

                    Wk_RegPath2 = DataArea.RegPath
                    Wk_Target2 = DataArea.TargetFilePath

                    DataArea.RegPath = DataArea.LastRegPath
                    DataArea.TargetFilePath = DataArea.LastLogoffTarget

                    If System.IO.File.Exists(DataArea.TargetFilePath) Then
                        'コンテンツのチェック
                        FileContentsCheck()
                    End If

                    DataArea.RegPath = Wk_RegPath2
                    DataArea.TargetFilePath = Wk_Target2
                End If
            End If
        End If
        ' The current target and key are recorded before the check, so a later run whose target
        ' differs can reach this file through the branch above.
        RegAccess7.SetReg(DataArea.RegKey, DataArea.RegLastLogoffTarget, DataArea.TargetFilePath)
        RegAccess7.SetReg(DataArea.RegKey, DataArea.RegLastRegPath, DataArea.RegPath)
        If System.IO.File.Exists(DataArea.TargetFilePath) Then
            'コンテンツのチェック
            FileContentsCheck()
        End If
        ' The same sequence repeats for the VirtualStore file under the V value names. The key
        ' recorded for it is RegPathV, and CopyFilePath now points at the separate V temp copy.
        If WatcherData.OSVersion >= WatcherData.Above6 Then
            DataArea.TargetFilePath = WatcherData.TargetFilePathV
            DataArea.TargetFileName = WatcherData.TargetFileNameV
            DataArea.CopyFilePath = WatcherData.CopyFilePathV
            DataArea.TargetDirectory = WatcherData.TargetDirectoryV
            DataArea.LastLogoffTarget = RegAccess7.GetReg(DataArea.RegKey, DataArea.RegLastLogoffTargetV)
            If DataArea.LastLogoffTarget <> "" Then
                If DataArea.TargetFilePath <> DataArea.LastLogoffTarget Then
                    DataArea.LastRegPath = RegAccess7.GetReg(DataArea.RegKey, DataArea.RegLastRegPathV)
                    If DataArea.LastRegPath <> "" Then
                        Dim Wk_RegPath2 As String
                        Dim Wk_Target2 As String

                        Wk_RegPath2 = DataArea.RegPath
                        Wk_Target2 = DataArea.TargetFilePath

                        DataArea.RegPath = DataArea.LastRegPath
                        DataArea.TargetFilePath = DataArea.LastLogoffTarget

                        If System.IO.File.Exists(DataArea.TargetFilePath) Then
                            'コンテンツのチェック
                            FileContentsCheck()
                        End If

                        DataArea.RegPath = Wk_RegPath2
                        DataArea.TargetFilePath = Wk_Target2
                    End If
                End If
            End If
            RegAccess7.SetReg(DataArea.RegKey, DataArea.RegLastLogoffTargetV, DataArea.TargetFilePath)
            RegAccess7.SetReg(DataArea.RegKey, DataArea.RegLastRegPathV, DataArea.RegPathV)
            If System.IO.File.Exists(DataArea.TargetFilePath) Then
                'コンテンツのチェック
                FileContentsCheck()
            End If
        End If

        'アプリケーション処理開始
        DataArea.WatchFlag = True

        'ループ処理
        Dim objform As frmWatcher = New frmWatcher

        ' Application.Run blocks in frmWatcher's message loop until the form closes; End then
        ' stops the process.
        Application.Run(objform)

        End
    End Sub 'main
    ''' <summary>
    ''' Forwards pending records from the file at DataArea.TargetFilePath. It reads a copy made at
    ''' CopyFilePath and splits each line on tabs into the 1-based LogWk array. A record passes two
    ''' time checks before pdmSub3 is run for it. ProceedFlag is true for the whole run and false on
    ''' return, including when the run is skipped.
    ''' </summary>
    Public Sub FileContentsCheck()
        Dim CloseFlg As Boolean = True
        Dim FileNum As Integer
        Dim LogMsg As String
        Dim LogData() As String
        Dim LogSize As Integer
        Dim FieldCount As Integer
        Dim ExeString As String
        Dim ExeResult As Boolean

        Dim filenow As Date
        Dim FileDate As Integer
        Dim FileTime As Integer
        Dim FileSeqNo As Integer
        Dim RangeChkFlag As Boolean

        Dim BChkFlag As Boolean

        Dim i As Integer

        DataArea.ProceedFlag = True

        If DataArea.EndFlag Then
            DataArea.ProceedFlag = False
        Else
            ' EndFlag alone skips the file without reading the registry; otherwise an EndRequest
            ' of "1" also skips it.
            If RegAccess7.GetReg(DataArea.RegKey, DataArea.EndRequest) = "1" Then
                DataArea.ProceedFlag = False
            End If
        End If
        If DataArea.ProceedFlag Then
            Try
                ' Overwrite is true, so a copy left by an earlier run is replaced before reading.
                File.Copy(DataArea.TargetFilePath, DataArea.CopyFilePath, True)
                FileNum = FreeFile()
                FileOpen(FileNum, DataArea.CopyFilePath, OpenMode.Input)
                ' From here on the outer Catch is responsible for closing the copy, which CloseFlg
                ' tracks.
                CloseFlg = False
                Do Until EOF(FileNum)
                    ' At least 19 slots are always made, so a line with fewer fields leaves the
                    ' missing ones as empty strings instead of indexing past the array; a longer
                    ' line widens LogWk to fit.
                    LogSize = 19
                    LogMsg = LineInput(FileNum)
                    If LogMsg <> "" Then
                        LogData = Split(LogMsg, vbTab)
                        If LogData.Length > 19 Then
                            LogSize = LogData.Length
                        End If
                        FieldCount = LogData.Length
                    End If
                    ' ReDim makes indexes 0 to LogSize; slot 0 is unused so field n of the line
                    ' sits at index n.
                    ReDim DataArea.LogWk(LogSize)
                    For i = 1 To LogSize
                        DataArea.LogWk(i) = ""
                    Next
                    For i = 1 To FieldCount
                        DataArea.LogWk(i) = LogData(i - 1)
                    Next
                    Try
                        ' Any failure from here to the send, such as a date part that is not a
                        ' number, is caught per line, so only that line is skipped and reading
                        ' goes on.
                        DataArea.LogFmt.JobId = DataArea.LogWk(1)
                        DataArea.LogFmt.wYear = DataArea.LogWk(2)
                        DataArea.LogFmt.wMonth = DataArea.LogWk(3)
                        DataArea.LogFmt.wDay = DataArea.LogWk(4)
                        ' The year, month and day strings are joined and later parsed as one
                        ' integer to compare with yyyymmdd values; HMS and QQ are built the same
                        ' way for time and milliseconds.
                        ADataArea.YMD = DataArea.LogFmt.wYear + DataArea.LogFmt.wMonth + DataArea.LogFmt.wDay
                        DataArea.LogFmt.wHour = DataArea.LogWk(5)
                        DataArea.LogFmt.wMinute = DataArea.LogWk(6)
                        DataArea.LogFmt.wSecond = DataArea.LogWk(7)
                        ADataArea.HMS = DataArea.LogFmt.wHour + DataArea.LogFmt.wMinute + DataArea.LogFmt.wSecond
                        DataArea.LogFmt.wMilliSecond = DataArea.LogWk(8)
                        ADataArea.QQ = DataArea.LogFmt.wMilliSecond
                        DataArea.LogFmt.PrinterName = DataArea.LogWk(9)
                        DataArea.LogFmt.MachineName = DataArea.LogWk(10)
                        ' A leading "\\" is removed from the machine name.
                        If Mid(DataArea.LogFmt.MachineName, 1, 2) = "\\" Then
                            DataArea.LogFmt.MachineName = Mid(DataArea.LogFmt.MachineName, 3)
                        End If
                        DataArea.LogFmt.UserName = DataArea.LogWk(11)
                        DataArea.LogFmt.DocumentName = DataArea.LogWk(12)
                        DataArea.LogFmt.TotalPage = DataArea.LogWk(13)
                        DataArea.LogFmt.PagePrinted = DataArea.LogWk(14)
                        DataArea.LogFmt.Copies = DataArea.LogWk(15)
                        DataArea.LogFmt.DocumentBytes = DataArea.LogWk(16)
                        DataArea.LogFmt.TotalBytes = DataArea.LogWk(17)
                        DataArea.LogFmt.SheetOfPaper = DataArea.LogWk(18)
                        ' A missing sheet count becomes "0" and a missing side value "1", so a
                        ' 17-field line still yields 19 fields when sent.
                        If DataArea.LogFmt.SheetOfPaper = "" Then
                            DataArea.LogFmt.SheetOfPaper = "0"
                        End If
                        DataArea.LogFmt.SideOfPaper = DataArea.LogWk(19)
                        If DataArea.LogFmt.SideOfPaper = "" Then
                            DataArea.LogFmt.SideOfPaper = "1"
                        End If

                        'UserName、MachineName フィールド長チェック
                        If LenB(DataArea.LogFmt.UserName) > 32 Then
                            ' Limits are measured in Shift_JIS bytes, not characters: 32 for user
                            ' and machine, 64 for printer, 255 for document name, each cut by MidB
                            ' from the first byte.
                            DataArea.LogFmt.UserName = MidB(DataArea.LogFmt.UserName, 1, 32)
                        End If
                        If LenB(DataArea.LogFmt.MachineName) > 32 Then
                            DataArea.LogFmt.MachineName = MidB(DataArea.LogFmt.MachineName, 1, 32)
                        End If
                        If LenB(DataArea.LogFmt.PrinterName) > 64 Then
                            DataArea.LogFmt.PrinterName = MidB(DataArea.LogFmt.PrinterName, 1, 64)
                        End If
                        If LenB(DataArea.LogFmt.DocumentName) > 255 Then
                            DataArea.LogFmt.DocumentName = MidB(DataArea.LogFmt.DocumentName, 1, 255)
                        End If

                        DataArea.CurrentDate = Integer.Parse(ADataArea.YMD)
                        DataArea.CurrentTime = Integer.Parse(ADataArea.HMS)
                        DataArea.CurrentSeqNo = Integer.Parse(ADataArea.QQ)
                        ' GetBaseTime runs for every line and loads the stored base from the key
                        ' at DataArea.RegPath, which during the previous-target pass is the
                        ' earlier recorded key.
                        GetBaseTime()
                        filenow = Now()
                        FileDate = filenow.Year * 10000 + filenow.Month * 100 + filenow.Day
                        FileTime = filenow.Hour * 10000 + filenow.Minute * 100 + filenow.Second
                        FileSeqNo = filenow.Millisecond
                        ' First check: the record must not be later than now, compared by date,
                        ' then time, then milliseconds; a record stamped in the future is skipped.
                        RangeChkFlag = True
                        If DataArea.CurrentDate > FileDate Then
                            RangeChkFlag = False
                        End If
                        If DataArea.CurrentDate = FileDate _
                            And DataArea.CurrentTime > FileTime Then
                            RangeChkFlag = False
                        End If
                        If DataArea.CurrentDate = FileDate _
                            And DataArea.CurrentTime = FileTime _
                            And DataArea.CurrentSeqNo > FileSeqNo Then
                            RangeChkFlag = False
                        End If
                        If RangeChkFlag Then
                            ' Second check: the record must be strictly after the base. On the
                            ' base's date with a base of 90507 and sequence 0, a record at 90507
                            ' with milliseconds 120 passes the third test, while one at 90506
                            ' fails all three.
                            BChkFlag = False
                            If DataArea.CurrentDate > DataArea.BaseDate Then
                                BChkFlag = True
                            End If
                            If DataArea.CurrentDate = DataArea.BaseDate _
                                And DataArea.CurrentTime > DataArea.BaseTime Then
                                BChkFlag = True
                            End If
                            If DataArea.CurrentDate = DataArea.BaseDate _
                                And DataArea.CurrentTime = DataArea.BaseTime _
                                And DataArea.CurrentSeqNo > DataArea.BaseSeqNo Then
                                BChkFlag = True
                            End If
                            If BChkFlag Then
                                ' The 19 fields are joined again with tabs in their original
                                ' order, carrying the cut and defaulted values.
                                DataArea.ClientParam = DataArea.LogFmt.JobId _
                                    + vbTab + DataArea.LogFmt.wYear _
                                    + vbTab + DataArea.LogFmt.wMonth _
                                    + vbTab + DataArea.LogFmt.wDay _
                                    + vbTab + DataArea.LogFmt.wHour _
                                    + vbTab + DataArea.LogFmt.wMinute _
                                    + vbTab + DataArea.LogFmt.wSecond _
                                    + vbTab + DataArea.LogFmt.wMilliSecond _
                                    + vbTab + DataArea.LogFmt.PrinterName _
                                    + vbTab + DataArea.LogFmt.MachineName _
                                    + vbTab + DataArea.LogFmt.UserName _
                                    + vbTab + DataArea.LogFmt.DocumentName _
                                    + vbTab + DataArea.LogFmt.TotalPage _
                                    + vbTab + DataArea.LogFmt.PagePrinted _
                                    + vbTab + DataArea.LogFmt.Copies _
                                    + vbTab + DataArea.LogFmt.DocumentBytes _
                                    + vbTab + DataArea.LogFmt.TotalBytes _
                                    + vbTab + DataArea.LogFmt.SheetOfPaper _
                                    + vbTab + DataArea.LogFmt.SideOfPaper
                                ' The record reaches pdmSub3 only through this one registry value,
                                ' so pdmSub3 must finish before the next record overwrites it;
                                ' WaitForExit keeps that one-at-a-time order.
                                RegAccess7.SetReg(DataArea.RegKey, DataArea.RegClientParam, DataArea.ClientParam)
                                DataArea.ExeString = DataArea.ApPath + "\pdmSub3.exe"
                                Dim pdmSP As Diagnostics.Process
                                pdmSP = Process.Start(DataArea.ExeString)
                                pdmSP.WaitForExit()
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Loop
                FileClose(FileNum)
                CloseFlg = True

            Catch ex As Exception
                ' The copy is closed only if it was opened; a failure in File.Copy or the first
                ' FileOpen leaves CloseFlg true and nothing to close.
                If CloseFlg = False Then
                    FileClose(FileNum)
                End If
            End Try
        End If
        ' Reset on every path, so ProceedFlag reads true only while a check is in progress.
        DataArea.ProceedFlag = False

    End Sub
    ''' <summary>
    ''' Loads the base timestamp into DataArea.BaseDate, BaseTime and BaseSeqNo from the key at
    ''' DataArea.RegPath. Each starts from the current moment and is replaced by a stored value when
    ''' one exists. A missing value is written from the current moment, so the first call for a new
    ''' key fixes the base at that call's time, with milliseconds as the sequence.
    ''' </summary>
    Public Sub GetBaseTime()
        DataArea.BaseNow = Now()
        DataArea.BaseDate = _
            DataArea.BaseNow.Year * 10000 + DataArea.BaseNow.Month * 100 + DataArea.BaseNow.Day
        DataArea.BaseTime = _
            DataArea.BaseNow.Hour * 10000 + DataArea.BaseNow.Minute * 100 + DataArea.BaseNow.Second
        DataArea.BaseSeqNo = DataArea.BaseNow.Millisecond

        ' A value that fails to parse ends the block early; the later parts keep their
        ' current-moment values and are neither read nor written on this call.
        Try
            DataArea.RegWk = RegAccess7.GetReg(DataArea.RegPath, "BaseDate")
            If DataArea.RegWk <> "" Then
                DataArea.BaseDate = Integer.Parse(DataArea.RegWk)
            Else
                DataArea.RegWk = _
                    Format(DataArea.BaseDate, "00000000")
                RegAccess7.SetReg(DataArea.RegPath, "BaseDate", DataArea.RegWk)
            End If
            DataArea.RegWk = RegAccess7.GetReg(DataArea.RegPath, "BaseTime")
            If DataArea.RegWk <> "" Then
                DataArea.BaseTime = Integer.Parse(DataArea.RegWk)
            Else
                DataArea.RegWk = _
                    Format(DataArea.BaseTime, "000000")
                RegAccess7.SetReg(DataArea.RegPath, "BaseTime", DataArea.RegWk)
            End If
            DataArea.RegWk = RegAccess7.GetReg(DataArea.RegPath, "BaseSeqNo")
            If DataArea.RegWk <> "" Then
                DataArea.BaseSeqNo = Integer.Parse(DataArea.RegWk)
            Else
                DataArea.RegWk = _
                    Format(DataArea.BaseSeqNo, "000")
                RegAccess7.SetReg(DataArea.RegPath, "BaseSeqNo", DataArea.RegWk)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Forwards one record given by the caller through the same registry value and pdmSub3 run as
    ''' FileContentsCheck, without the time checks. A record whose SideOfPaper is "60" is sent even
    ''' when EndFlag is set or EndRequest is "1".
    ''' </summary>
    Public Sub InspectLog(ByVal LogData As DataArea.LogFmt_STR)
        DataArea.ProceedFlag = True
        Dim ExeString As String
        Dim ExeResult As Boolean
        If LogData.SideOfPaper <> "60" Then
            If DataArea.EndFlag Then
                DataArea.ProceedFlag = False
            Else
                If RegAccess7.GetReg(DataArea.RegKey, DataArea.EndRequest) = "1" Then
                    DataArea.ProceedFlag = False
                End If
            End If
        End If
        If DataArea.ProceedFlag Then
            Try
                'UserName、MachineName フィールド長チェック
                If LenB(LogData.UserName) > 32 Then
                    LogData.UserName = MidB(LogData.UserName, 1, 32)
                End If
                If LenB(LogData.MachineName) > 32 Then
                    LogData.MachineName = MidB(LogData.MachineName, 1, 32)
                End If

                DataArea.ClientParam = LogData.JobId _
                    + vbTab + LogData.wYear _
                    + vbTab + LogData.wMonth _
                    + vbTab + LogData.wDay _
                    + vbTab + LogData.wHour _
                    + vbTab + LogData.wMinute _
                    + vbTab + LogData.wSecond _
                    + vbTab + LogData.wMilliSecond _
                    + vbTab + LogData.PrinterName _
                    + vbTab + LogData.MachineName _
                    + vbTab + LogData.UserName _
                    + vbTab + LogData.DocumentName _
                    + vbTab + LogData.TotalPage _
                    + vbTab + LogData.PagePrinted _
                    + vbTab + LogData.Copies _
                    + vbTab + LogData.DocumentBytes _
                    + vbTab + LogData.TotalBytes _
                    + vbTab + LogData.SheetOfPaper _
                    + vbTab + LogData.SideOfPaper
                RegAccess7.SetReg(DataArea.RegKey, DataArea.RegClientParam, DataArea.ClientParam)
                DataArea.ExeString = DataArea.ApPath + "\pdmSub3.exe"
                Dim pdmSP As Diagnostics.Process
                pdmSP = Process.Start(DataArea.ExeString)
                ' Waiting keeps sends one at a time; a failure to start or wait is swallowed, and
                ' ProceedFlag still ends false.
                pdmSP.WaitForExit()
            Catch ex As Exception
            End Try
        End If
        DataArea.ProceedFlag = False
    End Sub
    ''' <summary>
    ''' Reports whether a process exists whose name is myName without its last four characters. For
    ''' "pdmSub2.exe" ExeLength is 11, so "pdmSub2" is searched. On a match ProcessId receives its
    ''' id and the result is True; with none, the result is False and ProcessId keeps the value
    ''' passed in.
    ''' </summary>
    Public Function ProcessAliveCheck(ByRef myName As String _
        , ByVal ExeLength As Integer, ByRef ProcessId As Integer) As Boolean
        Dim ps As Process
        Dim prc() As Process

        prc = process.GetProcessesByName(Mid(myName, 1, ExeLength - 4))

        ProcessAliveCheck = False
        For Each ps In prc
            If ps.ProcessName = Mid(myName, 1, ExeLength - 4) Then
                ProcessId = ps.Id
                ProcessAliveCheck = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Brings a helper program to the state Fork asks for: True starts it from ExePath, False kills
    ''' the running one found by ExeName. Nothing is done if it is already in that state. After
    ''' acting it polls up to 10 times, 100 ms apart, about one second in all. It stops early once
    ''' the state matches and returns after the last poll either way.
    ''' </summary>
    Public Sub ProcessFork(ByVal Fork As Boolean, ByVal ExePath As String, ByVal ExeName As String _
        )
        Dim ProcessID As Integer
        Dim RC As Boolean
        Dim AP As Process
        Dim i As Integer

        RC = ProcessAliveCheck(ExeName, ExeName.Length, ProcessID)
        If RC = Fork Then
            'no action
            Exit Sub
        End If

        If Fork Then
            'start
            Dim P As Process = Process.Start(ExePath)
        Else
            'stop
            On Error GoTo ExitError
            ' If the process has already exited or cannot be killed, On Error jumps straight to
            ' the polling loop instead of raising.
            Dim Target As Process = Process.GetProcessById(ProcessID)

            '停止
            Target.Kill()
        End If
ExitError:
        For i = 1 To 10
            ' ProcessID is cleared each pass because only the alive result is used while polling.
            ProcessID = 0
            RC = ProcessAliveCheck(ExeName, ExeName.Length, ProcessID)
            If RC = Fork Then
                'no action
                Exit For
            End If
            'wait
            Thread.Sleep(100)
        Next

    End Sub
    ''' <summary>
    ''' Rewrites the data file at FilePath with only recent records. A line is kept when it has 17
    ''' or 19 tab fields and its date and time parse to within the last 10 days. Kept lines go in
    ''' 19-field form to a user-named temp file in the X directory, which then takes FilePath's
    ''' place. Empty lines, other field counts and lines that fail to parse are dropped.
    ''' </summary>
    Private Sub OldDataDelete(ByVal FilePath As String)
        Dim CloseFlg As Boolean = True
        Dim FileNum As Integer
        Dim TempFile2Write As Integer
        Dim LogMsg As String
        Dim LogData() As String
        Dim LogSize As Integer
        Dim FieldCount As Integer

        Dim TempPath As String
        TempPath = WatcherData.TargetDirectoryX + "\Temp_File1_" + DataArea.UserName

        Dim filenow As Date
        Dim RangeChkFlag As Boolean

        Dim i As Integer

        Try
            ' The temp file is opened for append below, so a file left by an earlier failed run is
            ' deleted first to keep its lines out of the result.
            If System.IO.File.Exists(TempPath) Then
                System.IO.File.Delete(TempPath)
            End If
        Catch ex As Exception
        End Try

        Try
            FileNum = FreeFile()
            FileOpen(FileNum, FilePath, OpenMode.Input)
            TempFile2Write = FreeFile()
            FileOpen(TempFile2Write, TempPath, OpenMode.Append)
            CloseFlg = False
            Do Until EOF(FileNum)
                LogSize = 19
                ' FieldCount is reset for each line so an empty line counts as 0 fields and is
                ' dropped by the length check.
                FieldCount = 0
                LogMsg = LineInput(FileNum)
                If LogMsg <> "" Then
                    LogData = Split(LogMsg, vbTab)
                    If LogData.Length > 19 Then
                        LogSize = LogData.Length
                    End If
                    FieldCount = LogData.Length
                End If
                'Len Check
                If FieldCount = 19 Or FieldCount = 17 Then
                    ReDim DataArea.LogWk(LogSize)
                    For i = 1 To LogSize
                        DataArea.LogWk(i) = ""
                    Next
                    For i = 1 To FieldCount
                        DataArea.LogWk(i) = LogData(i - 1)
                    Next
                    Try
                        DataArea.LogFmt.JobId = DataArea.LogWk(1)
                        DataArea.LogFmt.wYear = DataArea.LogWk(2)
                        DataArea.LogFmt.wMonth = DataArea.LogWk(3)
                        DataArea.LogFmt.wDay = DataArea.LogWk(4)
                        DataArea.LogFmt.wHour = DataArea.LogWk(5)
                        DataArea.LogFmt.wMinute = DataArea.LogWk(6)
                        DataArea.LogFmt.wSecond = DataArea.LogWk(7)
                        DataArea.LogFmt.wMilliSecond = DataArea.LogWk(8)
                        Dim LogDate As String
                        ' The parts form a "y/m/d h:m:s" text for Date.Parse, which reads it under
                        ' the current culture.
                        LogDate = DataArea.LogFmt.wYear + "/" + DataArea.LogFmt.wMonth + "/" + DataArea.LogFmt.wDay _
                            + " " + DataArea.LogFmt.wHour + ":" + DataArea.LogFmt.wMinute + ":" + DataArea.LogFmt.wSecond
                        ADataArea.QQ = DataArea.LogFmt.wMilliSecond
                        DataArea.LogFmt.PrinterName = DataArea.LogWk(9)
                        DataArea.LogFmt.MachineName = DataArea.LogWk(10)
                        DataArea.LogFmt.UserName = DataArea.LogWk(11)
                        DataArea.LogFmt.DocumentName = DataArea.LogWk(12)
                        DataArea.LogFmt.TotalPage = DataArea.LogWk(13)
                        DataArea.LogFmt.PagePrinted = DataArea.LogWk(14)
                        DataArea.LogFmt.Copies = DataArea.LogWk(15)
                        DataArea.LogFmt.DocumentBytes = DataArea.LogWk(16)
                        DataArea.LogFmt.TotalBytes = DataArea.LogWk(17)
                        DataArea.LogFmt.SheetOfPaper = DataArea.LogWk(18)
                        If DataArea.LogFmt.SheetOfPaper = "" Then
                            DataArea.LogFmt.SheetOfPaper = "0"
                        End If
                        DataArea.LogFmt.SideOfPaper = DataArea.LogWk(19)
                        If DataArea.LogFmt.SideOfPaper = "" Then
                            DataArea.LogFmt.SideOfPaper = "1"
                        End If
                        RangeChkFlag = False
                        Dim DocDate As Date
                        DocDate = Date.Parse(LogDate)
                        filenow = Now()
                        ' A record dated more than 10 days before now is dropped: one from 11 days
                        ' ago is left out, one from 3 days ago is written back.
                        If DocDate < filenow.AddDays(-10) Then
                            RangeChkFlag = True
                        End If
                        If RangeChkFlag = False Then
                            DataArea.ClientParam = DataArea.LogFmt.JobId _
                                + vbTab + DataArea.LogFmt.wYear _
                                + vbTab + DataArea.LogFmt.wMonth _
                                + vbTab + DataArea.LogFmt.wDay _
                                + vbTab + DataArea.LogFmt.wHour _
                                + vbTab + DataArea.LogFmt.wMinute _
                                + vbTab + DataArea.LogFmt.wSecond _
                                + vbTab + DataArea.LogFmt.wMilliSecond _
                                + vbTab + DataArea.LogFmt.PrinterName _
                                + vbTab + DataArea.LogFmt.MachineName _
                                + vbTab + DataArea.LogFmt.UserName _
                                + vbTab + DataArea.LogFmt.DocumentName _
                                + vbTab + DataArea.LogFmt.TotalPage _
                                + vbTab + DataArea.LogFmt.PagePrinted _
                                + vbTab + DataArea.LogFmt.Copies _
                                + vbTab + DataArea.LogFmt.DocumentBytes _
                                + vbTab + DataArea.LogFmt.TotalBytes _
                                + vbTab + DataArea.LogFmt.SheetOfPaper _
                                + vbTab + DataArea.LogFmt.SideOfPaper
                            ' PrintLine ends each written record with a line break, keeping one
                            ' record per line.
                            PrintLine(TempFile2Write, DataArea.ClientParam)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Loop
            FileClose(TempFile2Write)
            FileClose(FileNum)
            CloseFlg = True
            ' The temp file takes the log's place in one step, so a failure leaves the log whole.
            System.IO.File.Replace(TempPath, FilePath, Nothing)

        Catch ex As Exception
            ' After a failure the open files are closed; the temp file that may remain is deleted
            ' at the start of the next call.
            If CloseFlg = False Then
                FileClose(TempFile2Write)
                FileClose(FileNum)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Cuts str by Shift_JIS bytes: Start is a 1-based byte position and Length a byte count, where
    ''' 0 or too large means to the end. i is the number of bytes from Start on; for a 40-byte
    ''' string with Start 1 and Length 32, i is 40 and 32 bytes are copied and decoded. Empty input
    ''' returns an empty string.
    ''' </summary>
    Public Function MidB(ByVal str As String, ByVal Start As Integer, Optional ByVal Length As Integer = 0) As String
        If str = "" Then
            Return ""
        End If

        Dim bData() As Byte

        Dim i As Integer = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(str) - Start + 1
        If Length = 0 OrElse Length > i Then
            Length = i
        End If

        Dim enc As System.Text.Encoding = Encoding.GetEncoding("Shift-JIS")
        ReDim bData(Length - 1)
        Array.Copy(enc.GetBytes(str), Start - 1, bData, 0, Length)
        Dim strKekka As String = enc.GetString(bData)

        i = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strKekka) - Start + 1

        ' A trailing NUL character is dropped. Otherwise, when i recomputed from the decoded text
        ' is one more than Length, the last character is dropped, keeping the result within the
        ' requested byte count when Start is 1.
        If Asc(Right(strKekka, 1)) = 0 Then
            Return strKekka.Substring(0, strKekka.Length - 1)
        ElseIf (Length = i - 1) Then
            Return strKekka.Substring(0, strKekka.Length - 1)
        Else
            Return strKekka
        End If

    End Function
    ''' <summary>
    ''' Counts Shift_JIS bytes, so single-byte ASCII counts 1 and a two-byte character 2; "abc"
    ''' gives 3. The 32, 64 and 255 limits above use this count.
    ''' </summary>
    Public Function LenB(ByVal strValue As String) As Integer
        Return System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strValue)
    End Function
End Module
