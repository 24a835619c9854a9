Module WatcherData
    Public Const Above6 As Integer = 6
    Public OSVersion As Integer
    Public VirtualPath As String   'パスが入る
    '共通フォルダの印刷ログ(X)と、そのVirtualStoreの写し(V)
    Public TargetDirectoryX As String
    Public TargetFilePathX As String
    Public TargetFileNameX As String
    Public CopyFilePathX As String
    Public TargetDirectoryV As String
    Public TargetFilePathV As String
    Public TargetFileNameV As String
    Public CopyFilePathV As String

End Module
