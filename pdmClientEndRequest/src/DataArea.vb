''' <summary>
''' Holds the process-wide constants and variables shared by the project's code. These are the
''' registry key path and the value names stored under it, server settings, run-state flags, date
''' and sequence counters, and the layout for log records. Module members are shared, so each field
''' has one value for the whole process, set by whichever code wrote it last. Several value names
''' come in pairs, where the V-suffixed name refers to a second copy used for checking the first.
''' </summary>
Module DataArea

#Region "付帯情報"
    'レジストリのキー
    Public Const RegKey As String = "Software\PrintDocumentMonitor\Client"

    'レジストリへのアクセス項目
    Public Const EndRequest As String = "EndRequest"    '終了要求
    ''' <summary>
    ''' Each of these is a value name under RegKey, not a full path; callers pass RegKey and the
    ''' name separately, as frmEndReq does with EndRequest.
    ''' </summary>
    Public Const RegBaseDate As String = "BaseDate"     '起動時の日付
    Public Const RegBaseTime As String = "BaseTime"     '起動時の時分
    Public Const RegBaseSeqNo As String = "BaseSeqNo"   '起動時のシーケンスNO
    Public Const RegBaseDateV As String = "BaseDateV"   '起動時の日付確認用
    Public Const RegBaseTimeV As String = "BaseTimeV"   '起動時の時分確認用
    Public Const RegBaseSeqNoV As String = "BaseSeqNoV" '起動時のシーケンスNO確認用
    Public Const RegUrgency As String = "Urgency"       '緊急モードの設定
    Public Const RegClientParam As String = "ClientParameter" 'クライアントパラメータ
    Public RegWk As String                              'レジストリ引渡し
    Public RegPath As String                            '監視するパスの先頭部分格納
    Public RegPathV As String                           '監視するパス（確認用）
    Public ClientParam As String                        'クライアントパラメータの値

    ''' <summary>
    ''' frmEndReq deletes the Mode, IPAddress and PortNo values from RegKey in its final timer tick,
    ''' so these server settings are removed whenever an end request completes.
    ''' </summary>
    Public Const RegMode As String = "Mode"             'サーバーモード
    Public Const RegIP As String = "IPAddress"          'サーバーIPアドレス
    Public Const RegPort As String = "PortNo"           'サーバーポートNO
    Public IP As String                                 'サーバーIPアドレスの設定値
    Public Port As String                                'サーバーポートNOの設定値

    Public Const RegLastLogoffTarget As String = "LastLogoffTarget"
    Public Const RegLastLogoffTargetV As String = "LastLogoffTargetV"
    Public LastLogoffTarget As String
    Public LastLogoffTargetV As String

    Public Const RegLastRegPath As String = "LastRegPath"
    Public Const RegLastRegPathV As String = "LastRegPathV"   '確認用
    Public LastRegPath As String                '現在までに監視したフォルダパスを記録する
    Public LastRegPathV As String               '確認用

    ''' <summary>
    ''' Module-level Booleans default to False and Integers to 0, so every flag and counter here
    ''' starts cleared until some code assigns it.
    ''' </summary>
    Public EndFlag As Boolean           '終了リクエストフラグ
    Public ProceedFlag As Boolean       '処理中フラグ
    Public WkFlag As Boolean            '汎用フラグ
    Public SendErrFlag As Boolean       '回線異常識別フラグ
    Public UserName As String           'センター宛作成ファイルに記録するＰＣログオン名
    Public MachineName As String        'センター宛作成ファイルに記録的マシン名
    '------------------------------------
    'ファイルシステムウオッチャーパラメータ
    Public TargetFileName As String     '監視する作成されたファイル名
    Public TargetFilePath As String     '監視する作成されたファイルを含むパス名
    Public TargetDirectory As String    '監視する作成されたファイルを含むディレクトリー名
    '------------------------------------
    'システム日付保持(開始時 他)
    Public BaseDate As Integer
    Public BaseTime As Integer
    Public BaseSeqNo As Integer
    Public BaseNow As DateTime
    '------------------------------------
    '現在のシステム日付(処理中 他)
    Public CurrentDate As Integer
    Public CurrentTime As Integer
    Public CurrentSeqNo As Integer
    '------------------------------------
    Public ApPath As String            'アプリケーション起動パス

    Public CopyFilePath As String       'コピー作成するセンター作成ファイルパス

    Public Urgency As String            '緊急モード設定
    Public UrgencyV As String           '緊急モード設定値保持（確認用）

    Public StabIntvl As Integer         '安定処理時待ち秒数
    Public StabLoopCnt As Integer       '安定処理回数

    Public Configwk As String           'Config設定データ用

    Public EndIntvl As Integer          '終了要求時の秒数
    Public KickLoop As Integer          '回線異常時の終了処理ループ回数(120回)

    Public DSEndFlag As Boolean         'ドライブセンサー終了フラグ
    Public DSLoopCnt As Integer         'ドライブセンサーループ回数
    Public DSSLoopCnt As Integer        'ドライブセンサー再チェックループ回数(2分)
    Public DSSEndFlag As Boolean        'ドライブセンサー再チェック終了フラグ
    Public DriveSensorPath As String    'ドライブセンサーとしてのパス
    Public DRExistFlag As Boolean       'DRが存在するか否か
    Public Sub1Path As String           '引き渡す前のPath
    Public Sub2Path As String           '引き渡し後のPath

    ''' <summary>
    ''' Fields declared with Dim inside a Structure are Public, and every one is a String, so page
    ''' counts and byte sizes are held as text within the digit limits noted.
    ''' </summary>
    Public Structure LogFmt_STR         'ログファイル出力フォーマット
        '-------------------------------------------
        '[ログファイル出力日時]
        Dim JobId As String             '実行管理番号
        Dim wYear As String             '年
        Dim wMonth As String            '月
        Dim wDay As String              '日
        Dim wHour As String             '時
        Dim wMinute As String           '分
        Dim wSecond As String           '秒
        Dim wMilliSecond As String      'ミリ秒
        '------------------------------------------
        'pdmSub2の記録項目
        Dim PrinterName As String           '&H0011&05 プリンタ名
        Dim MachineName As String           '&H0011&06 端末名
        Dim UserName As String              '&H0011&07 ログインユーザー名
        Dim DocumentName As String          '&H0011&08 文書名
        Dim TotalPage As String             '&H0011&09 総ページ数(最大14桁)
        Dim PagePrinted As String           '&H0011&0A 印刷ページ数(最大14桁)
        Dim Copies As String                '&H0011&0B 部数(最大5桁)
        Dim DocumentBytes As String         '&H0011&0C 文書サイズ(バイト)(最大14桁)*0001
        Dim TotalBytes As String            '&H0011&0D 総サイズ(バイト)(最大14桁)*0002
        Dim SheetOfPaper As String          '&H0011&0E 用紙サイズ(不定)
        Dim SideOfPaper As String           '&H0011&0F 用紙区分()
    End Structure

    'ログファイル出力用
    Public LogFmt As LogFmt_STR
    Public LogWk() As String

    'ドライブセンサー読込用
    Public LogDSFmt As LogFmt_STR
    Public LogDSSFmt As LogFmt_STR
    Public ExeString As String
    Public WkNow As Date
    Public WatchFlag As Boolean         'パスワーカー

#End Region

End Module
