Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' What the tests share: the programs' folder (build/app), the "registry" files as the README's
''' setup leaves them, starting a program as its user does, and answering message boxes.
''' </summary>
Public Module TestEnv
    Public ReadOnly CommonData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Public ReadOnly AppDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "app"))
    Public Const ClientKey As String = "Software\PrintDocumentMonitor\Client"
    Public Const ServerKey As String = "Software\PrintDocumentMonitor\Server"
    Public Const SettingKey As String = "SOFTWARE\PrintDocumentMonitor\Setting"
    Public ReadOnly UserKey As String = ClientKey & "\" & Environment.UserName

    Public Function SregPath(key As String) As String
        Return Path.Combine(CommonData, key.Replace("\", "/") & ".sreg")
    End Function

    ''' <summary>Stops every program of the folder and empties the registry files.</summary>
    Public Sub ResetRegistry()
        StopAll()
        For Each key In {ClientKey, UserKey, ServerKey}
            Directory.CreateDirectory(Path.GetDirectoryName(SregPath(key)))
            File.WriteAllText(SregPath(key), "")
        Next
        Registry.CurrentUser.DeleteSubKeyTree(SettingKey, False)
    End Sub

    Public ReadOnly DBFile As String = Path.Combine(CommonData, "PrintDocumentMonitor/pdmDatabase.pdm")

    ''' <summary>A new empty database made from the schema, as setup.sh makes it.</summary>
    Public Sub ResetDatabase()
        File.Delete(DBFile)
        Shell("sqlite3 '" & DBFile & "' < '" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../pdm/src/pdmDatabase.sql") & "'")
    End Sub

    ''' <summary>What sqlite3 prints for the query, rows a line each, columns split by "|".</summary>
    Public Function Sql(query As String) As String
        Return Shell("sqlite3 '" & DBFile & "' """ & query.Replace("""", "\""") & """").TrimEnd()
    End Function

    Public Function GetReg(key As String, name As String) As String
        Return pdmSub2.RegAccess7.GetReg(key, name)
    End Function

    Public Sub SetReg(key As String, name As String, data As String)
        pdmSub2.RegAccess7.SetReg(key, name, data)
    End Sub

    ''' <summary>A locale whose dates read day first.</summary>
    Public Const DayFirst As String = "en_GB.UTF-8"

    Public Function Start(name As String, Optional lang As String = Nothing) As Process
        Dim psi As New ProcessStartInfo(Path.Combine(AppDir, name & ".exe"))
        psi.UseShellExecute = False
        If lang IsNot Nothing Then psi.EnvironmentVariables("LANG") = lang
        psi.WorkingDirectory = AppDir
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_MANAGED_WATCHER") = "1"
        Return Process.Start(psi)
    End Function

    Public Function Running(name As String) As Boolean
        Return Process.GetProcessesByName(name).Length > 0
    End Function

    Public Sub StopAll()
        For Each name In {"pdmWatcher", "pdmSub1", "pdmSub2", "pdmSub3", "pdmClientEndRequest", "pdmClientInit", "pdmRetriever", "pdmOldDataCleanUp"}
            For Each p In Process.GetProcessesByName(name)
                p.Kill()
                p.WaitForExit()
            Next
            WaitFor(Function() Not Running(name), 10)
        Next
    End Sub

    Public Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim limit = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>The X window (of any program on the display) whose title is the text, or "".</summary>
    Public Function FindWindow(title As String) As String
        For Each line In Shell("for w in $(xdotool search --name .); do echo ""$w $(xdotool getwindowname $w)""; done").Split(ChrW(10))
            Dim parts = line.Split(New Char() {" "c}, 2)
            If parts.Length = 2 AndAlso parts(1) = title Then Return parts(0)
        Next
        Return ""
    End Function

    ''' <summary>Clicks the control or window with that title, as the user would, once it shows.</summary>
    Public Sub ClickWindow(title As String)
        Assert.True(WaitFor(Function() FindWindow(title) <> "", 30), "no window " & title)
        Shell("xdotool mousemove --window " & FindWindow(title) & " 5 5 click 1")
    End Sub

    Public Function Shell(command As String) As String
        Dim psi As New ProcessStartInfo("bash", "-c """ & command.Replace("\", "\\").Replace("""", "\""") & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Runs the action on this thread; each form that it opens is handed once to respond.</summary>
    Public Sub WithDialogs(action As Action, respond As Action(Of Form))
        Dim before = Application.OpenForms.Cast(Of Form).ToList()
        Dim timer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form).Except(before).ToList()
                    before.Add(f)
                    respond(f)
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
    End Sub

    ''' <summary>Runs the action, answering each message box it shows with the answer; returns their texts.</summary>
    Public Function MessagesOf(action As Action, Optional answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim texts As New List(Of String)
        WithDialogs(action,
            Sub(f)
                Dim field = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If field IsNot Nothing Then
                    texts.Add(CStr(field.GetValue(f)))
                    f.DialogResult = answer
                End If
            End Sub)
        Return texts
    End Function
End Module
