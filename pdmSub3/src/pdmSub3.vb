' Records one print job per run and forwards it, along with any earlier unsent jobs, to a TCP
' server. Jobs not yet accepted are kept in a per-user tab-separated work file. main reads the
' job's 19 fields from the ClientParameter registry value, appends them to the work file and
' updates the Base registry values. It then reads the Mode and ErrFlag registry values to decide
' whether SendServer runs, and SendServer collects the pending records into SendArray and calls
' Send for each in order. On the first record the server does not answer "OK" for, the remaining
' records are written back, ErrFlag and ErrTime are set and Mode becomes Offline, so a later run
' retries after Intvl minutes. Module-level variables such as LogFmt, SendArray, WkPath,
' FileExistingFlag, IP and PortNo carry state from main into SendServer and Send, so main must set
' them first.
Imports System.Configuration
Imports System.Windows.Forms

Module pdmSub3

    Public Sub main(ByVal CmdArgs() As String)
        Dim AppSettingReader As AppSettingsReader = New AppSettingsReader()
        Dim cte As Integer

        Dim ProcessArray() As Process = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
        ' The array includes the current process, so UBound is 0 for a lone instance and 1 or more
        ' when another process with this executable's name is running; in that case this run ends
        ' at once and leaves the work file to the other process.
        Dim WkProcessCnt As Integer = UBound(ProcessArray)
        If WkProcessCnt <> 0 Then
            End
        End If

        ApPath = Application.StartupPath

        UserName = Environment.UserName
        MachineName = Environment.MachineName

        TargetDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PrintDocumentMonitor\Client"
        TargetFilePath = TargetDirectory & "\PrintData_" & UserName & ".dp1"
        TargetFileName = "PrintData_" & UserName & ".dp1"

        CopyFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PrintDocumentMonitor\Client\Temp_SendData_" & UserName


        ' Per-user work file holding the tab-separated lines not yet accepted by the server; main
        ' appends to it, and SendServer reads, rewrites or deletes it.
        WkPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PrintDocumentMonitor\Client\Work_SendData_" & UserName

        '' --------------------------------------
        ''  レジストリキーの設定
        '' --------------------------------------
        RegPath = GetReg("Software\PrintDocumentMonitor\Client", "LastRegPath")
        ' With no LastRegPath stored, per-user values such as ErrFlag, ErrTime and the Base values
        ' are kept under a subkey named after the Windows user.
        If RegPath = "" Then
            RegPath = "Software\PrintDocumentMonitor\Client\" & UserName

        End If

        ' Intvl is the number of minutes an Offline client waits after a failed send before
        ' retrying. It stays 1 when the setting is missing, not numeric or unreadable, because any
        ' exception is swallowed.
        Intvl = 1
        Try
            Configwk = AppSettingReader.GetValue("Intvl", Type.GetType("System.String")).ToString()
            If IsNumeric(Configwk) = True Then
                Intvl = Integer.Parse(Configwk)
            End If
        Catch ex As Exception

        End Try

        '------------------------------------------------
        'レジストリ値取得
        '------------------------------------------------
        IP = "127.0.0.1"
        ' The server defaults to the local machine on port 49400. A PortNo that Integer.Parse
        ' rejects throws into the empty Catch, which keeps the default port but keeps any
        ' IPAddress already read.
        PortNo = 49400
        Try
            RegWk = GetReg("Software\PrintDocumentMonitor\Client", "IPAddress")
            If RegWk <> "" Then
                IP = RegWk
            End If

            RegWk = GetReg("Software\PrintDocumentMonitor\Client", "PortNo")
            If RegWk <> "" Then
                PortNo = Integer.Parse(RegWk)
            End If
        Catch ex As Exception

        End Try

        '------------------------------------------------
        'コマンドライン分割 & ログフォーマットへ移送
        '------------------------------------------------
        CmdCnt = 19
        ' CmdData is sized 0 to 19 and only indexes 1 to 19 are used, matching the 1-based field
        ' numbers below. Clearing them first makes fields missing from the parameter empty strings
        ' rather than Nothing.
        ReDim CmdData(CmdCnt)
        For cte = 1 To CmdCnt
            CmdData(cte) = ""
        Next

        RegWk = GetReg("Software\PrintDocumentMonitor\Client", "ClientParameter")


        ' Only the first 19 tab-separated fields are kept. With 21 fields the last two are
        ' dropped; with 5 fields, CmdData(6) to CmdData(19) stay empty.
        Dim StrArray() As String = Split(RegWk, vbTab)
        Dim ArrayCnt As Integer = StrArray.Length
        If ArrayCnt > CmdCnt Then ArrayCnt = CmdCnt
        For cte = 1 To ArrayCnt
            CmdData(cte) = StrArray(cte - 1)
        Next

        ' The parameter is removed once copied, so a later run that finds no ClientParameter
        ' records a line of empty fields instead of repeating this job.
        'レジストからパラメータを削除（メモリー２４００出力抑止対策
        DeleteReg("Software\PrintDocumentMonitor\Client", "ClientParameter")

        'ログフォーマットにコピー
        LogFmt.JobId = CmdData(1)
        LogFmt.wYear = CmdData(2)
        LogFmt.wMonth = CmdData(3)
        LogFmt.wDay = CmdData(4)
        ' YMD and HMS are plain concatenations of the field text, so each is empty only when all
        ' three of its parts are empty; Send relies on that to skip a record.
        YMD = LogFmt.wYear & LogFmt.wMonth & LogFmt.wDay
        LogFmt.wHour = CmdData(5)
        LogFmt.wMinute = CmdData(6)
        LogFmt.wSecond = CmdData(7)
        HMS = LogFmt.wHour & LogFmt.wMinute & LogFmt.wSecond
        LogFmt.wMilliSecond = CmdData(8)
        QQ = LogFmt.wMilliSecond

        LogFmt.PrinterName = CmdData(9)
        LogFmt.MachineName = CmdData(10)
        LogFmt.UserName = CmdData(11)
        LogFmt.DocumentName = CmdData(12)
        LogFmt.TotalPage = CmdData(13)
        LogFmt.PagePrinted = CmdData(14)
        LogFmt.Copies = CmdData(15)
        LogFmt.DocumentBytes = CmdData(16)
        LogFmt.TotalBytes = CmdData(17)
        LogFmt.SheetOfPaper = CmdData(18)
        LogFmt.SideOfPaper = CmdData(19)

        ' Joins the 19 fields with 18 tabs and ends with CRLF. SendServer writes the same layout
        ' on failure and parses it back with TextFieldParser.
        Dim WriteBuff As String = ""
        For cte = 1 To CmdCnt
            WriteBuff = WriteBuff & CmdData(cte)
            If Not (cte = CmdCnt) Then
                WriteBuff = WriteBuff & vbTab
            End If
        Next
        WriteBuff = WriteBuff & vbCrLf

        ' -------------------------------------
        ' バックアップファイル有無チェック
        ' -------------------------------------
        FileExistingFlag = True
        ' Whether the work file existed must be checked before the append below creates it.
        ' SendServer uses this flag to send only the in-memory job when no earlier lines were
        ' pending.
        If IO.File.Exists(WkPath) = False Then
            FileExistingFlag = False
        End If

        ' The append happens before any send and in every mode. In Local mode, or in Offline mode
        ' still inside its wait, the job simply builds up in the work file for a later run.
        My.Computer.FileSystem.WriteAllText(WkPath, WriteBuff, True)
        '----------------------------------------------------
        ' エラー無しで出力した時の処理
        '----------------------------------------------------
        If Not (CmdData(19) = "30") And Not (CmdData(19) = "40") And Not (CmdData(19) = "50") And Not (CmdData(19) = "60") Then
            ' The Base date, time and sequence registry values follow the latest job, unless its
            ' last field is 30, 40, 50 or 60.
            SetReg(RegPath, "BaseDate", YMD)
            SetReg(RegPath, "BaseTime", HMS)
            SetReg(RegPath, "BaseSeqNo", QQ)
        End If

        ' -------------------------------------
        ' レジストリー　エラー状態の確認
        ' -------------------------------------
        Errtimer = False
        RegWk = GetReg(RegPath, "ErrFlag")
        ' A missing ErrFlag is created as "0". Any other value than "0" marks a pending send
        ' failure, which only the Offline branch examines.
        If RegWk = "" Then
            ' --------------------------------------------
            ' ErrFlagが無い場合 ("0"設定に初期化)
            ' --------------------------------------------
            RegWk = "0"
            SetReg(RegPath, "ErrFlag", RegWk)
        ElseIf Not (RegWk = "0") Then
            ' --------------------------------------------
            ' ErrFlagが有る　かつ　エラー中
            ' --------------------------------------------
            Errtimer = True
        End If

        ' -------------------------------------
        ' レジストリー　モードの確認
        ' -------------------------------------
        RegWk = GetReg("Software\PrintDocumentMonitor\Client", "Mode")
        ' A missing Mode starts the client in Local mode, where jobs are stored but never sent.
        If RegWk = "" Then
            ' --------------------------------------------
            ' 初期設定　等　
            ' --------------------------------------------
            Mode = "Local"
            SetReg("Software\PrintDocumentMonitor\Client", "Mode", Mode)
        Else
            ' --------------------------------------------
            ' モード変更無し　の設定
            ' --------------------------------------------
            Mode = RegWk
        End If

        ' -------------------------------------
        ' モードによる分岐
        ' -------------------------------------
        Select Case Mode
            ' Offline retries only after Intvl minutes have passed since ErrTime. With Intvl = 1
            ' and ErrTime at 10:00:00, a run at 10:00:40 leaves Chk False and the job waits in the
            ' work file, while a run at 10:01:05 clears ErrFlag and sends.
            Case "Offline"
                ' --------------------------------------------
                ' 前回  Errtimer = true　設定実行時間を再経過した場合
                ' --------------------------------------------
                Dim Chk As Boolean = False

                ' --------------------------------------------
                '  前回 Errtimer = false　　実行可能
                ' --------------------------------------------
                If Errtimer = False Then
                    Chk = True
                Else
                    ' --------------------------------------------
                    ' 　前回 Errtimer/= false　実行時間 経過確認
                    ' --------------------------------------------
                    Try
                        ' A missing or unparsable ErrTime is replaced with the current time and
                        ' saved, so the wait restarts from this run instead of sending at once.
                        RegWk = GetReg(RegPath, "ErrTime")

                        If RegWk <> "" Then
                            ErrTime = DateTime.Parse(RegWk)
                        Else
                            ErrTime = Now
                            SetReg(RegPath, "ErrTime", ErrTime.ToString)
                        End If
                    Catch ex As Exception
                        ErrTime = Now

                        SetReg(RegPath, "ErrTime", ErrTime.ToString)
                    End Try

                    If ErrTime.AddMinutes(Intvl) < Now Then
                        Chk = True
                        Errtimer = False
                        SetReg(RegPath, "ErrFlag", "0")

                    End If
                End If

                ' --------------------------------------------
                ' 　Errtimer = false　実行   
                ' --------------------------------------------
                If Chk = True Then
                    ' Mode is saved as Online before sending. If any record then fails, SendServer
                    ' writes Offline back, so the stored mode reflects the outcome of this
                    ' attempt.
                    Mode = "Online"

                    SetReg("Software\PrintDocumentMonitor\Client", "Mode", Mode)

                    Call SendServer()
                End If
            Case "Online"

                ' --------------------------------------------
                ' サーバー送信
                ' --------------------------------------------
                Call SendServer()
            ' Nothing is sent in Local mode; the job stays in the work file.
            Case "Local"
            ' Any unrecognised Mode value is replaced with Local and nothing is sent.
            Case Else
                ' --------------------------------------------
                ' 終了
                ' --------------------------------------------
                Mode = "Local"
                SetReg("Software\PrintDocumentMonitor\Client", "Mode", Mode)
        End Select
        End
    End Sub

    '---------------------------------------------------
    '    印刷情報をサーバーへ送信
    '---------------------------------------------------
    Private Sub SendServer()

        ' -------------------------------------
        ' Wkファイルがない場合の処理
        ' -------------------------------------
        If FileExistingFlag = False Then
            ' With no earlier work file, the only pending record is the job just built, so it is
            ' taken from LogFmt instead of being parsed from the file. SendArray is 1-based, and
            ' index 0 is never used.
            SendArrayCnt = 1
            ReDim SendArray(SendArrayCnt)
            SendArray(SendArrayCnt) = LogFmt

            ' -------------------------------------
            ' Wkファイルがある時の処理
            ' -------------------------------------
        Else
            ' Otherwise every line of the work file becomes one SendArray entry, in file order,
            ' with the job main just appended as the last line.
            SendArrayCnt = 0

            Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(WkPath)


                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.SetDelimiters(vbTab)
                ' The lines are written unquoted, so a quote in a field is part of its text.
                MyReader.HasFieldsEnclosedInQuotes = False

                '末尾まで繰り返す

                While MyReader.EndOfData = False
                    Try
                        '現在行のフィールドを読み取る
                        Dim CurrentFields As String() = MyReader.ReadFields()

                        '現在行の全フィールドを処理する
                        Dim ct As Integer = 0
                        ' LogWk is recreated empty for each line. Fields past the 19th grow the
                        ' array but are not copied into LogFmt, and absent fields stay Nothing.
                        ReDim LogWk(19)
                        Dim currentField As String
                        For Each currentField In CurrentFields
                            ct = ct + 1
                            If ct > 19 Then
                                ReDim Preserve LogWk(ct)
                            End If
                            LogWk(ct) = currentField

                        Next
                    Catch

                    End Try

                    LogFmt.JobId = LogWk(1)
                    LogFmt.wYear = LogWk(2)
                    LogFmt.wMonth = LogWk(3)
                    LogFmt.wDay = LogWk(4)
                    YMD = LogFmt.wYear & LogFmt.wMonth & LogFmt.wDay
                    LogFmt.wHour = LogWk(5)
                    LogFmt.wMinute = LogWk(6)
                    LogFmt.wSecond = LogWk(7)
                    HMS = LogFmt.wHour & LogFmt.wMinute & LogFmt.wSecond
                    LogFmt.wMilliSecond = LogWk(8)
                    QQ = LogFmt.wMilliSecond

                    LogFmt.PrinterName = LogWk(9)
                    LogFmt.MachineName = LogWk(10)
                    LogFmt.UserName = LogWk(11)
                    LogFmt.DocumentName = LogWk(12)
                    LogFmt.TotalPage = LogWk(13)
                    LogFmt.PagePrinted = LogWk(14)
                    LogFmt.Copies = LogWk(15)
                    LogFmt.DocumentBytes = LogWk(16)
                    LogFmt.TotalBytes = LogWk(17)
                    LogFmt.SheetOfPaper = LogWk(18)
                    LogFmt.SideOfPaper = LogWk(19)

                    ' SendArray grows by one slot per line. The first ReDim, without Preserve,
                    ' discards whatever the array held before.
                    SendArrayCnt = SendArrayCnt + 1
                    If SendArrayCnt = 1 Then
                        ReDim SendArray(SendArrayCnt)
                    Else
                        ReDim Preserve SendArray(SendArrayCnt)
                    End If
                    SendArray(SendArrayCnt) = LogFmt
                End While
            End Using
        End If


        If SendArrayCnt > 0 Then
            For i As Integer = 1 To SendArrayCnt
                Dim Chk As Boolean = Send(i)

                ' Records are sent strictly in order and the loop stops at the first failure.
                ' Records before index i were already answered OK and are not kept; the failed
                ' record and all later ones are written back.
                If Chk = False Then

                    ' --------------------------------------------
                    '  エラーの場合
                    '  バックアップファイルを削除
                    '  未出力分をバックアップファイルにコピー
                    '  レジストリセット(エラー)
                    '  エラー時間を記録
                    '  モードを（Offline)
                    ' --------------------------------------------

                    ' バックアップファイル削除
                    Try
                        ' The work file is deleted and rebuilt rather than edited, because
                        ' WriteAllText below only appends; a failed delete is ignored.
                        IO.File.Delete(WkPath)
                    Catch ex As Exception

                    End Try

                    ' 未出力分をバックアップファイルにコピー
                    For kk As Integer = i To SendArrayCnt
                        Dim WriteBuff As String = SendArray(kk).JobId & vbTab & SendArray(kk).wYear & vbTab & SendArray(kk).wMonth & vbTab & SendArray(kk).wDay & vbTab & SendArray(kk).wHour & vbTab & SendArray(kk).wMinute & vbTab & SendArray(kk).wSecond & vbTab & SendArray(kk).wMilliSecond & vbTab & SendArray(kk).PrinterName & vbTab & SendArray(kk).MachineName & vbTab & SendArray(kk).UserName & vbTab & SendArray(kk).DocumentName & vbTab & SendArray(kk).TotalPage & vbTab & SendArray(kk).PagePrinted & vbTab & SendArray(kk).Copies & vbTab & SendArray(kk).DocumentBytes & vbTab & SendArray(kk).TotalBytes & vbTab & SendArray(kk).SheetOfPaper & vbTab & SendArray(kk).SideOfPaper & vbCrLf

                        My.Computer.FileSystem.WriteAllText(WkPath, WriteBuff, True)
                    Next


                    ' レジストリセット(エラー)
                    SetReg(RegPath, "ErrFlag", "1")
                    ' Together, ErrFlag, ErrTime and Mode send the next run down the Offline
                    ' branch, which waits Intvl minutes from this time before retrying.
                    ErrTime = Now()
                    SetReg(RegPath, "ErrTime", ErrTime.ToString)
                    SetReg("Software\PrintDocumentMonitor\Client", "Mode", "Offline")

                    Return
                End If
            Next

            ' --------------------------------------------
            ' WKファイルを削除
            ' --------------------------------------------
            Try
                ' Reached only when every record was accepted or skipped, so nothing remains
                ' pending.
                IO.File.Delete(WkPath)
            Catch ex As Exception

            End Try
        End If
    End Sub

    '--------------------------------------------------------
    ' 1レコードをサーバーへ送信
    '--------------------------------------------------------
    Private Function Send(ByVal i As Integer) As Boolean
        ' Starts as True and is set False on a rejected reply or any exception; a record that
        ' never connects still returns True.
        Send = True

        Try
            ' The request is the 19 fields separated by tabs, with no line ending; the server's
            ' reply alone ends the exchange.
            Dim Request As String = SendArray(i).JobId & vbTab & SendArray(i).wYear & vbTab & SendArray(i).wMonth & vbTab & SendArray(i).wDay & vbTab & SendArray(i).wHour & vbTab & SendArray(i).wMinute & vbTab & SendArray(i).wSecond & vbTab & SendArray(i).wMilliSecond & vbTab & SendArray(i).PrinterName & vbTab & SendArray(i).MachineName & vbTab & SendArray(i).UserName & vbTab & SendArray(i).DocumentName & vbTab & SendArray(i).TotalPage & vbTab & SendArray(i).PagePrinted & vbTab & SendArray(i).Copies & vbTab & SendArray(i).DocumentBytes & vbTab & SendArray(i).TotalBytes & vbTab & SendArray(i).SheetOfPaper & vbTab & SendArray(i).SideOfPaper

            ' These overwrite the shared YMD and HMS. main has already stored its own values in
            ' the registry, so here they only feed the check below.
            YMD = SendArray(i).wYear & SendArray(i).wMonth & SendArray(i).wDay
            HMS = SendArray(i).wHour & SendArray(i).wMinute & SendArray(i).wSecond


            ' Records with an empty date or time, such as a job read from an empty
            ' ClientParameter, are not sent but count as successes, so they are dropped from the
            ' work file.
            If Not (YMD = "") And Not (HMS = "") Then

                ' ＴＣＰクライアントを作成し、サーバーと接続する
                Dim tcp As New System.Net.Sockets.TcpClient()
                ' A connection failure throws, and the Catch turns it into False, which keeps the
                ' record in the work file and switches to Offline.
                tcp.Connect(IP, PortNo)

                ' ＮetworkStreamを取得する
                Dim ns As System.Net.Sockets.NetworkStream = tcp.GetStream()

                ' サーバーにデータを送信する
                ' 文字列をByte型配列に変換 UTF-8方式

                Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
                Dim sendBytes As Byte() = enc.GetBytes(Request)


                ' NetworkStream.Write() でサーバーに送信する
                ns.Write(sendBytes, 0, sendBytes.Length)
                ns.Flush()

                '÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷

                Dim ms As New System.IO.MemoryStream()
                ' resBytes has 4097 elements because VB array bounds are inclusive. Read blocks
                ' until the server replies, and the loop keeps reading while more bytes are
                ' already buffered.
                Dim resBytes(4096) As Byte
                Dim resSize As Integer
                Do
                    ' Dataがあるか、調べる
                    ' 受信 NetworkStream.Read()
                    resSize = ns.Read(resBytes, 0, resBytes.Length)
                    ' Dataがなかったら切断されたと判断する
                    If resSize = 0 Then
                        ' A read of zero bytes means the server closed the connection, and the
                        ' record fails even if some reply bytes arrived earlier.
                        ns.Close()
                        tcp.Close()
                        Return False
                    End If

                    ' 受信したデータを蓄積する
                    ms.Write(resBytes, 0, resSize)

                    ' まだネットワークストリームにデータがあるか調べる
                    ' 最後まで読み取れるようにStreamはすぐに閉じない

                Loop While ns.DataAvailable

                ' The reply is decoded as UTF-8 and must be exactly "OK". "ok", "OK" followed by a
                ' newline, or a longer message all make Send return False.
                Dim retReq As String = enc.GetString(ms.ToArray())
                ms.Close()

                '÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷÷

                If Not (retReq = "OK") Then
                    Send = False
                End If


                ' 閉じる
                ns.Close()
                tcp.Close()

            End If
        Catch ex As Exception
            ' Any exception from connecting, writing or reading makes the record fail.
            Send = False
        End Try


    End Function

End Module
