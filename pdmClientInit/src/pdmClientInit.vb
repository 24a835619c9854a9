Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Text
''' <summary>
''' Entry module that ends at once if another copy is running. It migrates a settings file named in
''' the user registry, loads Mode, IP and Port from the .sreg store with INI fallbacks, and then
''' shows the init form.
''' </summary>
Module pdmClientInit
    Public FileName As String
    Public DirName As String
    Public EXEName As String
    ''' <summary>
    ''' True only when Mode, IPAddress and PortNo were all found non-empty in the .sreg store;
    ''' otherwise main reloads all three from pdmClientInit.ini.
    ''' </summary>
    Public SetFlag As Boolean
    Public Mode As String

    Public Const Title As String = "pdmClientInit"

    ''' <summary>
    ''' Inside this module, calls to GetPrivateProfileString resolve to this StringBuilder version
    ''' rather than the string-buffer one in RegAccess7, because the containing module's own members
    ''' are found first.
    ''' </summary>
    <DllImport("KERNEL32.DLL", CharSet:=CharSet.Auto)> _
    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    <STAThread()> _
    Sub main()

        Dim Reader As New System.Configuration.AppSettingsReader()

        ' The process list includes this process, so an upper bound other than 0 means at least
        ' one other process has the same name.
        If UBound(Process.GetProcessesByName _
       (Process.GetCurrentProcess.ProcessName)) <> 0 Then
            End
        End If

        ApPath = Application.StartupPath
        ' A wkDir value under the current user's key names a folder holding an INI that replaces
        ' the shared copy under CommonApplicationData. The value is removed afterwards, so the
        ' copy happens only once.
        RegWk = GetRegX("Software\PrintDocumentMonitor\Client", "wkDir")
        If RegWk <> "" Then

            If File.Exists(RegWk & "\pdmClientInit.ini") = True Then
                File.Copy(RegWk & "\pdmClientInit.ini", _
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & _
                "\PrintDocumentMonitor\Client\pdmClientInit.ini", True)
            End If
            DeleteRegX("Software\PrintDocumentMonitor\Client", "wkDir")

        End If

        ' If any one of the three values is missing, all three are overwritten from the INI. For
        ' example, if Mode and IPAddress are set but PortNo is empty, the stored Mode and IP are
        ' still replaced.
        SetFlag = True

        RegWk = GetReg("Software\PrintDocumentMonitor\Client", "Mode")
        If RegWk = "" Then
            SetFlag = False
        Else
            Mode = RegWk
        End If

        RegWk = GetReg("Software\PrintDocumentMonitor\Client", "IPAddress")
        If RegWk = "" Then
            SetFlag = False
        Else
            IP = RegWk
        End If
        RegWk = GetReg("Software\PrintDocumentMonitor\Client", "PortNo")
        If RegWk = "" Then
            SetFlag = False
        Else
            Port = RegWk
        End If

        If SetFlag = False Then
            Dim sb As StringBuilder = New System.Text.StringBuilder
            Dim rtn As Integer
            Dim fnm As String

            ' Each read returns at most 255 characters plus the terminator. The same builder is
            ' reused, and each call overwrites its contents.
            sb.Capacity = 256
            fnm = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & _
                "\PrintDocumentMonitor\Client\pdmClientInit.ini"
            Mode = "Online"
            Try
                rtn = GetPrivateProfileString("PDMCLIENTINIT", "pdmMode", Mode, sb, sb.Capacity, fnm)
                Mode = sb.ToString
            Catch ex As Exception

            End Try
            IP = "127.0.0.1"
            Try
                rtn = GetPrivateProfileString("PDMCLIENTINIT", "pdmIPAddress", IP, sb, sb.Capacity, fnm)
                IP = sb.ToString
            Catch ex As Exception

            End Try
            Port = "49400"
            Try
                rtn = GetPrivateProfileString("PDMCLIENTINIT", "pdmPortNo", Port, sb, sb.Capacity, fnm)
                Port = sb.ToString
            Catch ex As Exception

            End Try

        End If
       
        ' The process ends once the form closes and Run returns.
        Dim fint = New frmInit
        Application.Run(fint)
        End

    End Sub


End Module
''' <summary>
''' Keeps "registry" values in INI-format .sreg files, with Get/Set/DeleteReg, and in the real
''' current-user registry, with the X variants.
''' </summary>
Module RegAccess7
    ' INIファイル用
    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Function GetIni(ByVal ApName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal Filename As String) As String
        Dim cBuff As String, sBuff As String
        GetIni = ""
        Try
            ' The API writes the value and a null into the 255-space buffer. Everything from the
            ' null onward is cut off. If the buffer holds no null, Left gets -1, raises an error,
            ' and an empty string is returned.
            cBuff = Space(255)
            Call GetPrivateProfileString(ApName, KeyName, Defaults, cBuff, Len(cBuff), Filename)
            sBuff = Left(cBuff, InStr(cBuff, Chr(0)) - 1)
            GetIni = sBuff
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Rslt is False only when the call throws. The API's own return value is not checked.
    ''' </summary>
    Private Sub PutIni(ByVal ApName As String, ByVal KeyName As String, ByVal Param As String, ByVal Filename As String, ByRef Rslt As Boolean)
        Rslt = True
        Try
            Call WritePrivateProfileString(ApName, KeyName, Param, Filename)
        Catch ex As Exception
            Rslt = False
        End Try
    End Sub
    Public Function GetReg(ByRef key As String, ByRef nm As String) As String
        Dim fnm As String
        GetReg = ""
        ' For example, key "Software\PrintDocumentMonitor\Client" maps to
        ' "Software\PrintDocumentMonitor\Client.sreg" under CommonApplicationData. Values are read
        ' from its REG section.
        fnm = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & key & ".sreg"
        If File.Exists(fnm) = False Then
           
            Exit Function
        End If

        GetReg = GetIni("REG", nm, "", fnm)
    End Function
    Public Function GetRegX(ByRef key As String, ByRef nm As String) As String
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim data As String

        'keyからRegistryKeyオブジェクトを取得する
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, False)
        GetRegX = ""
        If regkey Is Nothing Then
            '取得できなかった
            Exit Function
        End If

        '取得した値の名前が存在するか調べる
        data = regkey.GetValue(nm)
        ' An empty string equals Nothing in VB, so an empty stored value is reported as absent,
        ' the same as a missing one.
        If data = Nothing Then
            '取得した値の名前が存在しない
        Else
            GetRegX = data
            '取得した値の名前が存在する
        End If

        '閉じる
        regkey.Close()
    End Function

    Public Function SetReg(ByRef key As String, ByRef nm As String, ByRef data As String) As Boolean
        Dim Rslt As Boolean
        Dim fnm As String
        fnm = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & key & ".sreg"
        ' On first write, the folder and an empty file are created and Everyone is granted full
        ' control before the value is written, so later writers can update the shared file.
        If File.Exists(fnm) = False Then
            If Not Directory.Exists(Directory.GetParent(fnm).ToString) Then
                ' ディレクトリが存在しない場合は作成する 
                Directory.CreateDirectory(Directory.GetParent(fnm).ToString)
            End If
            Using fstream As System.IO.FileStream = File.Create(fnm)
                ' FileStreamオブジェクトの解放
                AccessRightChange(fnm)
            End Using
            System.Windows.Forms.Application.DoEvents()
        End If
        PutIni("REG", nm, data, fnm, Rslt)
        SetReg = Rslt
    End Function
    Public Sub AccessRightChange(ByVal Path As String)
        Dim fif As System.IO.FileInfo = New System.IO.FileInfo(Path)

        Try
            ' 現在のアクセスコントロールセキュリティを取得
            Dim fil As System.Security.AccessControl.FileSecurity = fif.GetAccessControl()

            ' Everyoneに対するフルコントロールを許可する設定を追加
            Dim everyoneAccessRule As System.Security.AccessControl.FileSystemAccessRule _
            = New System.Security.AccessControl.FileSystemAccessRule( _
            "Everyone", _
            System.Security.AccessControl.FileSystemRights.FullControl, _
            System.Security.AccessControl.AccessControlType.Allow)
            fil.AddAccessRule(everyoneAccessRule)

            ' FileSecurityオブジェクトを参照でなく値として使用
            ' つまり，コピーに対して設定結果を反映するため，
            ' 改めてSetAccessControl()で戻す必要がある
            fif.SetAccessControl(fil)
        Catch ex As Exception
            ' A failure to change access is only shown to the user; SetReg still goes on to write
            ' the value.
            MessageBox.Show(ex.Message)
        End Try
        fif = Nothing
    End Sub

    ''' <summary>
    ''' Creates the key if needed and always returns True when no exception is raised.
    ''' </summary>
    Public Function SetRegX(ByRef key As String, ByRef nm As String, ByRef data As String) As Boolean
        Dim regkey As Microsoft.Win32.RegistryKey

        'キーの作成
        regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(key)

        'キーに値を書き込む
        regkey.SetValue(nm, data)

        SetRegX = True

        '閉じる
        regkey.Close()
    End Function

    ''' <summary>
    ''' Deletion writes an empty value rather than removing the key. GetReg treats an empty value as
    ''' absent, and True is returned when it was already empty.
    ''' </summary>
    Public Function DeleteReg(ByRef key As String, ByRef nm As String) As Boolean
        Dim data As String = GetReg(key, nm)
        DeleteReg = True
        If data = "" Then
            Exit Function
        End If

        DeleteReg = SetReg(key, nm, "")
    End Function


    ''' <summary>
    ''' Any error, including a missing key where OpenSubKey returns Nothing, is caught, and the
    ''' function then returns its default of False. Both deletions pass False so that a missing
    ''' value or subkey does not raise an error.
    ''' </summary>
    Public Function DeleteRegX(ByRef key As String, ByRef nm As String) As Boolean
        Try
            'キーを開く
            Dim regkey As Microsoft.Win32.RegistryKey
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, True)
            '値を削除する
            regkey.DeleteValue(nm, False)

            'サブキーを削除する
            regkey.DeleteSubKey(nm, False)

            DeleteRegX = True

            '閉じる
            regkey.Close()

        Catch ex As Exception

        End Try


    End Function
End Module
