' Defines the registry value names under one client key and the module-wide state that the loop in
' pdmSub2 shares between its passes and calls. Main sets ApPath, UserName, MachineName, EndIntvl
' and KickLoop once. Main and InspectLog then read and write RegWk, ProceedFlag, DSEndFlag,
' DSLoopCnt, LogDSFmt, ClientParam and ExeString on every pass. Everything here is Public in a
' Module, so any code in the program can change it between steps.
Option Strict Off
Option Explicit On

Module DataArea
    ''' <summary>
    ''' Every GetReg and SetReg call in pdmSub2 uses this one key path, and the value names below
    ''' are looked up under it.
    ''' </summary>
    Public Const RegKey = "Software\PrintDocumentMonitor\Client"

    ''' <summary>
    ''' When this value reads "1", pdmSub2 neither relaunches the watcher nor runs pdmSub3, but
    ''' unlike its own EndRequestSub2 it does not end pdmSub2.
    ''' </summary>
    Public Const EndRequest = "EndRequest"
    '=================================================================================
    '         基本時刻を特定するためのレジストリデータ名の定義
    '=================================================================================
    Public Const RegBaseDate = "BaseDate"
    Public Const RegBaseTime = "BaseTime"
    Public Const RegBaseSeqNo = "BaseSeqNo"
    '=================================================================================
    '     ７．１サーバで新設されたレジストリデータの名称の定義
    '=================================================================================
    ' 基本時刻(変換前）
    Public Const RegBaseDateV = "BaseDateV"
    Public Const RegBaseTimeV = "BaseTimeV"
    Public Const RegBaseSeqNoV = "BaseSeqNoV"
    Public Const RegUrgency = "Urgency"
    '=================================================================================
    '       クライアントパラメータ連絡レジストリデータ名の定義
    '=================================================================================
    Public Const RegClientParam = "ClientParameter"
    ''' <summary>
    ''' Holds the EndRequestSub2 value read at the top of each pass: "1" ends the process, and an
    ''' empty read is treated as a first run and seeded with "0".
    ''' </summary>
    Public RegWk As String
    Public RegPath As String
    Public RegPathV As String
    ''' <summary>
    ''' Tab-separated record that InspectLog builds and writes under ClientParameter before starting
    ''' pdmSub3.exe. JobId, PrinterName and DocumentName are not copied: the first field is a
    ''' literal "0", and two empty fields follow the millisecond and the user name.
    ''' </summary>
    Public ClientParam As String

    '=================================================================================
    '       Watcherの動作モード, 通知先のIPアドレス,PORT番号を入手するレジストリデータ
    '=================================================================================
    Public Const RegMode = "Mode"
    Public Const RegIP = "IPAddress"
    Public Const RegPort = "PortNo"
    Public IP As String
    Public Port As String

    '=================================================================================
    '       Watcherの最後に連絡した通知先情報を読み込むためのレジストリデータ
    '=================================================================================
    Public Const RegLastLogoffTarget = "LastLogoffTarget"
    Public Const RegLastLogoffTargetV = "LastLogoffTargetV"

    Public LastLogoffTarget As String
    Public LastLogoffTargetV As String
    '=================================================================================
    '          最後に登録したパスを読み込むためのレジストリデータ
    '=================================================================================
    Public Const RegLastRegPath = "LastRegPath"
    Public LastRegPath As String
    '=================================================================================
    '          最後に登録したパス（変換後）を読み込むためのレジストリデータ
    '=================================================================================
    Public Const RegLastRegPathV = "LastRegPathV"
    Public LastRegPathV As String

    Public EndFlag As Boolean
    ''' <summary>
    ''' Set True at the start of each end-request check and forced back to False after the step it
    ''' guards, so it carries nothing from one check to the next.
    ''' </summary>
    Public ProceedFlag As Boolean
    Public WkFlag As Boolean
    Public SendErrFlag As Boolean

    Public UserName As String
    Public MachineName As String
    ''' <summary>
    ''' All fields are strings so they can be joined straight into ClientParam; the date parts
    ''' arrive pre-padded, e.g. 5 March gives wMonth "03" and wDay "05".
    ''' </summary>
    Public Structure LogFmt_STR
        Public JobId As String
        Public wYear As String
        Public wMonth As String
        Public wDay As String
        Public wHour As String
        Public wMinute As String
        Public wSecond As String
        Public wMilliSecond As String
        Public PrinterName As String
        Public MachineName As String
        Public UserName As String
        Public DocumentName As String
        Public TotalPage As String
        Public PagePrinted As String
        Public Copies As String
        Public DocumentBytes As String
        Public TotalBytes As String
        Public SheetOfPaper As String
        Public SideOfPaper As String
    End Structure
    Public TargetFileName As String
    Public TargetFilePath As String
    Public TargetDirectory As String

    '基本時刻管理変数（レジストリへセットする基本時間の編集項目）
    Public BaseDate As Integer      '基本日付
    Public BaseTime As Integer      '基本時刻
    Public BaseSeqNo As Integer     '再開順序番号
    Public BaseNow As System.DateTime
    '　直近の安定状態を検査した日時を表す（精度：秒）
    Public CurrentDate As Integer      '現行日付
    Public CurrentTime As Integer      '現行時刻
    Public CurrentSeqNo As Integer     '現行再開順序番号

    'トレースログフォルダのパスバッファ
    Public ApPath As String
    'プリントコピー格納フォルダパス編集領域
    Public CopyFilePath As String
    '優先度の内容を退避.
    Public Urgency As String
    Public UrgencyV As String
    Public StabIntvl As Integer
    Public StabLoopCnt As Integer
    ''' <summary>
    ''' Scratch string for each app setting that Main reads before Integer.Parse.
    ''' </summary>
    Public Configwk As String
    ''' <summary>
    ''' Seconds that Main sleeps between passes; the defaults of 3 and 10 give a wait of about 30
    ''' seconds before pdmSub3 runs and the watcher is restarted.
    ''' </summary>
    Public EndIntvl As Integer
    ''' <summary>
    ''' Number of passes to wait after the watcher is first found missing; the product
    ''' EndIntvl*KickLoop must lie in 15..60, or else both revert to their defaults.
    ''' </summary>
    Public KickLoop As Integer
    ''' <summary>
    ''' True from the pass that first finds pdmWatcher.exe missing until the KickLoop wait ends;
    ''' while it is set, passes count DSLoopCnt up instead of stamping a new record.
    ''' </summary>
    Public DSEndFlag As Boolean
    Public DSLoopCnt As Integer
    Public DSSLoopCnt As Integer
    Public DSSEndFlag As Boolean

    'Log Record
    Public DriveSensorPath As String
    Public LogFmt As LogFmt_STR
    'Drive Exist
    Public DRExistFlag As Boolean

    'Copy Path
    Public Sub1Path As String
    Public Sub2Path As String

    Public LogWk() As String
    ''' <summary>
    ''' Filled on the pass that first sees the watcher gone, so the time it carries is that
    ''' detection moment and not the time InspectLog later sends it.
    ''' </summary>
    Public LogDSFmt As LogFmt_STR
    Public LogDSSFmt As LogFmt_STR
    Public ExeString As String

    ''' <summary>
    ''' A single Now snapshot, so all date parts come from the same instant and cannot straddle a
    ''' second or day boundary.
    ''' </summary>
    Public WkNow As Date
    Public WatchFlag As Boolean
End Module
