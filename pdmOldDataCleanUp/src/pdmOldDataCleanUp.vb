Imports System.Data.OleDb

Module pdmOldDataCleanUp
    ''' <summary>
    ''' Connection, command and reader shared by every DBFunctionPdmR call in main. main disposes
    ''' and clears cmdX after each call.
    ''' </summary>
    Private cnX As New OleDb.OleDbConnection
    Private cmdX As OleDbCommand
    Private drX As OleDbDataReader
    <STAThread()>
    Public Sub main()
        ' The returned array includes this process, so UBound is 0 only when it is the sole
        ' instance. With two instances running, UBound is 1 and this one exits.
        If UBound(System.Diagnostics.Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) <> 0 Then
            End
        End If
        '初期設定
        ApPath = Application.StartupPath
        DBPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\PrintDocumentMonitor"
        DBFullPath = DBPath + "\" + "pdmDatabase" + ".pdm"
        DBName = "pdmDatabase"

        Dim DeleteWhere As String
        ' Latch that limits cleanup to one run per matching hour. It is reset once the hour or day
        ' no longer matches.
        Dim TimerProcStart As Boolean = False
        Dim i As Integer
        Dim dbrecs As Integer
        Dim wkdateTime As Date
        Do
            ' A value of "1" is a stop request. It is reset to "0" before exiting, so the next
            ' start is not stopped at once. The check repeats on every pass of the loop.
            If GetReg("Software\PrintDocumentMonitor\Server", "CleanUpEndRequerst") = "1" Then
                SetReg("Software\PrintDocumentMonitor\Server", "CleanUpEndRequerst", "0")
                End
            End If

            'タイマー動作時間
            RegWk = GetReg("Software\PrintDocumentMonitor\Server", "RegTimerTime")
            If RegWk <> "" Then
                ' Integer.Parse throws on a non-numeric value, and nothing in main catches it.
                TimerTime = Integer.Parse(RegWk)
            Else
                TimerTime = 3
            End If
            'タイマー動作日
            RegWk = GetReg("Software\PrintDocumentMonitor\Server", "RegTimerDay")
            If RegWk <> "" Then
                TimerDay = Integer.Parse(RegWk)
            Else
                TimerDay = 2
            End If
            'タイマー動作月
            RegWk = GetReg("Software\PrintDocumentMonitor\Server", "RegTimerMonth")
            If RegWk <> "" Then
                TimerMonth = Integer.Parse(RegWk)
            Else
                TimerMonth = 12
            End If

            wkdateTime = Now.AddMonths(-TimerMonth)
            ' The cutoff is the same moment TimerMonth months ago. It is formatted with the
            ' invariant culture inside # delimiters, giving a Jet date literal whose form does not
            ' depend on the machine's locale.
            DeleteWhere = "dbDateTime < #" + wkdateTime.ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) + "#"
            ' DayOfWeek counts Sunday as 0, so the +1 maps Sunday to 1 through Saturday to 7. The
            ' default 2 therefore means Monday.
            If TimerDay = 0 Or TimerDay = Now.DayOfWeek + 1 Then
                ' The loop wakes every ten minutes, so this hour matches on about six passes.
                ' TimerProcStart keeps all but the first from running again.
                If Now.Hour = TimerTime Then
                    If TimerProcStart = False Then
                        If DBPath <> "" Then
                            If GetReg("Software\PrintDocumentMonitor\Server", "CleanUpEndRequerst") = "1" Then
                                SetReg("Software\PrintDocumentMonitor\Server", "CleanUpEndRequerst", "0")
                                End
                            End If

                            ' "1" marks a cleanup in progress. Every exit below resets it to "0"
                            ' before End.
                            SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "1")

                            If Not DBFunctionPdmR.DBOpen(cnX, DBName, DBPath, "1") Then
                                SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "0")
                                End
                            End If
                            ' Counts the rows older than the cutoff into dbrecs. When the count is
                            ' zero, nothing is deleted, but the database is still closed and
                            ' compacted.
                            If Not DBFunctionPdmR.RecordCountGet(cnX, cmdX, drX, DBPath, "AccessInfo", DeleteWhere, dbrecs, "2") Then
                                SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "0")
                                End
                            End If
                            cmdX.Dispose()
                            cmdX = Nothing
                            If dbrecs > 0 Then
                                If Not DBFunctionPdmR.RecordDelete(cnX, cmdX, drX, DBPath, "AccessInfo", DeleteWhere, "3") Then
                                    SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "0")
                                    End
                                End If
                                cmdX.Dispose()
                                cmdX = Nothing
                                ' The count is taken again after the bulk delete. If rows remain,
                                ' the same delete is retried once for each remaining row; a
                                ' recount of 3 gives up to three more attempts.
                                If Not DBFunctionPdmR.RecordCountGet(cnX, cmdX, drX, DBPath, "AccessInfo", DeleteWhere, dbrecs, "4") Then
                                    SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "0")
                                    End
                                End If
                                cmdX.Dispose()
                                cmdX = Nothing
                                If dbrecs > 0 Then
                                    For i = 1 To dbrecs
                                        If Not DBFunctionPdmR.RecordDelete(cnX, cmdX, drX, DBPath, "AccessInfo", DeleteWhere, "5") Then
                                            SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "0")
                                            End
                                        End If
                                        cmdX.Dispose()
                                        cmdX = Nothing
                                    Next
                                End If
                            End If
                            ' The connection is closed before compaction because Jet compacts only
                            ' a database that is not open. CompactDB's result is ignored.
                            If Not DBFunctionPdmR.DBClose(cnX, "6") Then
                                SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "0")
                                End
                            End If
                            CompactDB("6")

                            SetReg("Software\PrintDocumentMonitor\Server", "CleanUpworking", "0")

                        End If
                        ' Set even when no work was done, so later passes in the same hour skip
                        ' the run.
                        TimerProcStart = True
                    End If
                Else
                    TimerProcStart = False

                End If
            Else
                TimerProcStart = False
            End If
            ' 600000 ms is ten minutes between passes.
            Threading.Thread.Sleep(600000)
        Loop

    End Sub
    ''' <summary>
    ''' Compacts the database with JRO by writing a compacted copy to Compact_pdmDatabase.pdm,
    ''' copying it over the original, then deleting the copy. Errors are swallowed and the function
    ''' always returns True.
    ''' </summary>
    Private Function CompactDB(ByVal Sno As String) As Boolean

        Dim db As New JRO.JetEngine
        CompactDB = True
        Try
            Dim OldName As String
            Dim NewName As String
            OldName = DBPath + "\" + "pdmDatabase" + ".pdm"

            NewName = DBPath + "\" + "Compact_" + "pdmDatabase" + ".pdm"
            ' Both connection strings carry the same database password, so the compacted copy
            ' keeps it.
            Dim Par1 As String = "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='<DB_PASSWORD>';Data Source=" + OldName
            Dim Par2 As String = "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='<DB_PASSWORD>';Data Source=" + NewName
            ' Any leftover copy is deleted first because CompactDatabase needs a destination that
            ' does not yet exist.
            System.IO.File.Delete(NewName)
            db.CompactDatabase(Par1, Par2)
            ' This line is reached only if compaction succeeded. Otherwise the original file stays
            ' untouched.
            System.IO.File.Copy(NewName, OldName, True)
            System.IO.File.Delete(NewName)
        Catch

        End Try

    End Function
End Module
