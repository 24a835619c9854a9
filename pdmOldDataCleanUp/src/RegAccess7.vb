Imports Microsoft.win32
Imports System.IO
Imports System.Security.AccessControl
Module RegAccess7
    ''' <summary>
    ''' Win32 ANSI call that writes one key=value pair into a section of an INI-format file. PutIni
    ''' ignores its integer result.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" _
    Alias "WritePrivateProfileStringA" _
    (ByVal lpAppName As String,
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Win32 ANSI call that copies a key's value, or lpDefault when the key is absent, into the
    ''' caller's preallocated buffer and ends it with a null character. GetIni reads the value back
    ''' out of that buffer.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" _
       Alias "GetPrivateProfileStringA" _
       (ByVal lpAppName As String, _
       ByVal lpKeyName As String, _
       ByVal lpDefault As String, _
       ByVal lpReturnedString As String, _
       ByVal nSize As Integer, _
       ByVal lpFileName As String) As Integer

    ' *----------------------------------------------------------------------
    ' 	機能	:	ＩＮＩファイルの取得
    ' 	返り値	:   あり：取得データ，なし：空白
    ' 	機能説明 : 指定レジストリ変数より、データを返す
    ' 	備考 	:	（使用例）　data = GetIni("設定", "フォルダ名", "", "C:¥123¥Init.Txt")

    ' *----------------------------------------------------------------------
    '   引き数	:　 ApName  -I-   Section File中のセクション名
    '           : 　KeyName -I-   上セクション以下のキー名
    '           : 　Default -I-   条件に一致するものが無い場合のデフォルト値
    '           : 　Filename −I−  レジストリファイル名
    ' *----------------------------------------------------------------------
    Private Function GetIni(ByVal ApName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal Filename As String) As String
        Dim Sv As String
        Dim idx As Integer

        GetIni = ""
        Try
            ' The buffer holds 255 characters, so values longer than 254 characters come back cut
            ' short.
            Sv = Space$(255)
            idx = GetPrivateProfileString(ApName, KeyName, Defaults, Sv, Len(Sv), Filename)
            ' The text before the first null character is the value. For example, "abc" fills the
            ' buffer as "abc" + Chr(0) + padding, so InStr gives 4 and Left keeps 3 characters. A
            ' missing key with an empty default gives InStr 1, so the result is "".
            GetIni = Left$(Sv, InStr(Sv, Chr(0)) - 1)
        Catch ex As Exception
        End Try

    End Function

    ' *----------------------------------------------------------------------
    ' 	機能	:	ＩＮＩファイル書き込み
    ' 	備考 	:	（使用例）　PutIni("設定", "フォルダ名", "data", "C:¥123¥Init.Txt" ,rslt)

    ' *----------------------------------------------------------------------
    '   引き数	:　 ApName  -I-   Section File中のセクション名
    '           : 　KeyName -I-   上セクション以下のキー名
    '           : 　param   -I-    書き込みデータ
    '           : 　Filename −I−  レジストリファイル名
    '           : 　Rslt    -O-   
    ' *----------------------------------------------------------------------
    Private Sub PutIni(ByVal ApName As String, ByVal KeyName As String, ByVal Param As String, ByVal Filename As String, ByRef Rslt As Boolean)
        ' Rslt turns False only when the call raises an exception. The integer returned by
        ' WritePrivateProfileString is not checked.
        Rslt = True
        Try
            WritePrivateProfileString(ApName, KeyName, Param, Filename)
        Catch ex As Exception
            Rslt = False
        End Try

    End Sub

    ' *----------------------------------------------------------------------
    ' 	機能	: 	レジストリから値を得る
    ' 	返り値	: 	レジストリから値が得られた時はその値
    '           : 　得られない時は空の文字列（空の文字を得る方法がない）
    ' 	機能説明 : レジストリファイルから値を検索し、得られた値を返す
    ' 	備考	: 	（例） tm = GetReg("設定", "開始時間")
    ' *----------------------------------------------------------------------
    '   引数	: 　key	    -I- レジストリキー
    '           : 　name    -I- レジストリ値名
    ' *----------------------------------------------------------------------
    Public Function GetReg(ByRef key As String, ByRef nm As String) As String
        Dim ApName As String
        GetReg = ""
        ' The "registry" here is an INI-format file, <key>.sreg, under the common application data
        ' folder. All values sit in its section "REG". Because key contains backslashes, it
        ' becomes subfolders: "Software\PrintDocumentMonitor\Server" maps to
        ' ...\Software\PrintDocumentMonitor\Server.sreg.
        ApName = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\" + key + ".sreg"
        ' A missing file and an empty value both give "", so callers cannot tell the two apart.
        If File.Exists(ApName) = False Then Exit Function
        'INIファイルのデータ読み込み
        GetReg = GetIni("REG", nm, "", ApName)
    End Function
    ''' <summary>
    ''' Reads the value from the real registry under HKEY_CURRENT_USER, opened read-only. A missing
    ''' key or a missing value returns "".
    ''' </summary>
    Public Function GetRegX(ByRef key As String, ByRef nm As String) As String
        Dim objKey As RegistryKey
        Dim tmp As String
        objKey = Registry.CurrentUser.OpenSubKey(key, False)
        GetRegX = ""
        If objKey Is Nothing Then
            Exit Function
        End If
        tmp = objKey.GetValue(nm)
        If tmp <> Nothing Then GetRegX = tmp
        objKey.Close()
    End Function
    ''' <summary>
    ''' Writes to the same .sreg file that GetReg reads. On first use it creates the parent folders
    ''' and an empty file, then writes the value through PutIni and returns PutIni's result.
    ''' </summary>
    Public Function SetReg(ByRef key As String, ByRef nm As String, ByRef data As String) As Boolean
        Dim ApName As String
        ApName = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\" + key + ".sreg"
        'レジストリファイルが無ければ作成
        If File.Exists(ApName) = False Then
            If Directory.Exists(Directory.GetParent(ApName).ToString) = False Then
                Directory.CreateDirectory(Directory.GetParent(ApName).ToString)
            End If
            ' AccessRightChange runs while the new file is still open. The Using block then closes
            ' the file before PutIni writes to it.
            Using fs As FileStream = File.Create(ApName)
                AccessRightChange(ApName)
            End Using
            Application.DoEvents()
        End If
        Dim Rs As Boolean
        'INIファイルへのデータ書き込み
        PutIni("REG", nm, data, ApName, Rs)
        SetReg = Rs
    End Function

    ' *-------------------------------------------------------------------------------
    '   機能	:	ファイルに権限を与える
    ' *-------------------------------------------------------------------------------

    Public Sub AccessRightChange(ByVal Path As String)
        Dim fi As New FileInfo(Path)
        Try

            '現在のアクセス制御リストを取得する
            Dim fs As FileSecurity = fi.GetAccessControl()
            Dim fsar As New FileSystemAccessRule( _
                "Everyone", _
                FileSystemRights.FullControl, _
                AccessControlType.Allow)
            'FileSystemAccessRuleを追加する
            fs.AddAccessRule(fsar)

            'アクセス制御リストを設定する
            fi.SetAccessControl(fs)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        fi = Nothing
    End Sub
    ''' <summary>
    ''' CreateSubKey opens the HKEY_CURRENT_USER key, or creates it if missing, with write access.
    ''' The function returns True whenever SetValue does not throw. Exceptions reach the caller.
    ''' </summary>
    Public Function SetRegX(ByRef key As String, ByRef nm As String, ByRef data As String) As Boolean
        Dim objKey As RegistryKey
        objKey = Registry.CurrentUser.CreateSubKey(key)
        objKey.SetValue(nm, data)
        SetRegX = True
        objKey.Close()
    End Function
    ''' <summary>
    ''' Does not remove the entry. It overwrites the value with "", which GetReg then reports the
    ''' same as a missing value. If the value already reads as "", nothing is written, so no .sreg
    ''' file gets created just to delete from it.
    ''' </summary>
    Public Function DeleteReg(ByRef key As String, ByRef nm As String) As Boolean
        DeleteReg = True
        If GetReg(key, nm) = "" Then Exit Function
        DeleteReg = SetReg(key, nm, "")
    End Function
    ''' <summary>
    ''' Opens the key with write access, then removes both a value and a subkey named nm, neither of
    ''' which throws if absent. If the key is missing, the resulting exception is caught and the
    ''' function returns its default, False.
    ''' </summary>
    Public Function DeleteRegX(ByRef key As String, ByRef nm As String) As Boolean
        Dim objKey As RegistryKey
        Try
            objKey = Registry.CurrentUser.OpenSubKey(key, True)
            objKey.DeleteValue(nm, False)
            objKey.DeleteSubKey(nm, False)
            DeleteRegX = True
            objKey.Close()
        Catch ex As Exception
        End Try
    End Function
End Module
