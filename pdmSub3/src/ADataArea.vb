''' <summary>
''' pdmSub3's own state: the record taken from ClientParameter, the work file, the server and
''' mode settings, the error timer and the records to send. pdmWatcher shares YMD, HMS and QQ.
''' </summary>
Module ADataArea
    Public CmdCnt As Integer                'ClientParameterの項目数
    Public CmdData() As String              'ClientParameterの項目(1～)
    Public YMD As String                    '年月日
    Public HMS As String                    '時分秒
    Public QQ As String                     'ミリ秒
    Public WkPath As String                 '送信待ちの記録ファイル
    Public Intvl As Integer                 'エラー後の再送信待ち(分)
    Public PortNo As Integer                'pdmRetrieverのポート番号
    Public Mode As String                   'Online / Offline / Local
    Public FileExistingFlag As Boolean      '記録ファイルが追記前からあったか
    Public Errtimer As Boolean              'エラー中
    Public ErrTime As Date                  'エラーの時刻
    Public SendArray() As LogFmt_STR        '送信するレコード(1～)
    Public SendArrayCnt As Integer
End Module
