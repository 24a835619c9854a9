''' <summary>
''' The console's state: the shown tab and its period, the per-tab periods and counts, the
''' sort choices, the user/machine choice of the 指定 dialogs, and the Utility dialogs' switches.
''' </summary>
Module ConsoleData
    'タブ番号(DispDataS, PrintEdit)
    Public Const IchiranDisp As Integer = 1         '印刷一覧
    Public Const UserIchiranDisp As Integer = 2     'ユーザ別
    Public Const MachineIchiranDisp As Integer = 3  'マシン別
    Public Const Fdisp As Integer = 4               'ファイル名指定
    Public Const Odisp As Integer = 5               'その他

    Public DispDataS As Integer                     '表示中のタブ(0:なし)
    Public DispIndex As Integer                     'CB1の期間(13:すべて)
    Public DispFromY As Integer
    Public DispFromM As Integer
    Public DispToY As Integer
    Public DispToM As Integer
    'タブ毎の表示期間
    Public DispIndexFp(5) As Integer
    Public DispFromYFp(5) As Integer
    Public DispFromMFp(5) As Integer
    Public DispToYFp(5) As Integer
    Public DispToMFp(5) As Integer
    'タブ毎の表示件数
    Public DispCountI As Integer
    Public DispCountU As Integer
    Public DispCountM As Integer
    Public DispCountF As Integer
    Public DispCountO As Integer

    Public PrintData As String                      '印刷・出力データ
    Public SelectSection As String                  '表示行の部署名
    Public IMSort As Boolean                        'マシン名順
    Public IUSort As Boolean                        'ユーザ名順
    Public StopSw As Boolean

    Public UserAssignKind As Integer                '1:ユーザ 2:部署のみ 3:部署以下全て
    Public MachineAssignKind As Integer
    Public SQLUser As String
    Public SQLMachine As String
    Public MSectionInfotbl() As SectionInfo_STR     'マシン指定の部署
    Public MSectionInfoCnt As Integer

    Public OPFlag As Boolean
    Public MemberEntryF As Integer                  '1:ユーザ登録 2:マシン登録
    Public ListSw As Boolean                        'True:ユーザ一覧 False:マシン一覧
    Public ClientInstall As String                  'クライアントPCに導入("Y")

    ''' <summary>The count of rows past which a display warns (警告表示数, server key WarningNo).</summary>
    Public Function WarningNo() As Integer
        RegWk = GetReg(RegKey, "WarningNo")
        Return If(RegWk = "", 10000, Integer.Parse(RegWk))
    End Function

    <System.Runtime.InteropServices.DllImport("shell32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, EntryPoint:="ShellExecuteA")> _
    Public Function ShellExecute(ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    End Function
End Module
