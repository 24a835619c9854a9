''' <summary>
''' Holds program-wide state as module-level members: registry value names under one client key,
''' plus connection settings, flags, dates, paths and log-record layouts that any code in the
''' project can read or write without qualification. The setup form reads IP and Port to fill its
''' fields and writes them back before storing them under RegKey with the RegIP and RegPort names.
''' Because these are shared globals, a value set in one place is seen everywhere. None of the
''' strings here has an initialiser, so each starts as Nothing.
''' </summary>
Module DataArea
    ''' <summary>
    ''' Written as a relative path with no hive prefix, so the hive is picked by the code that opens
    ''' it.
    ''' </summary>
    Public Const RegKey As String = "Software\PrintDocumentMonitor\Client"
    ''' <summary>
    ''' Value name only. The setup form deletes this value and a sibling EndRequestSub2 under RegKey
    ''' whenever it closes, whether the settings were saved or not.
    ''' </summary>
    Public Const EndRequest As String = "EndRequest"
    Public Const RegBaseDate As String = "BaseDate"
    Public Const RegBaseTime As String = "BaseTime"
    Public Const RegBaseSeqNo As String = "BaseSeqNo"
    ''' <summary>
    ''' The V-suffixed names are separate registry values, paired with the unsuffixed names above.
    ''' </summary>
    Public Const RegBaseDateV As String = "BaseDateV"
    Public Const RegBaseTimeV As String = "BaseTimeV"
    Public Const RegBaseSeqNoV As String = "BaseSeqNoV"
    Public Const RegUrgency As String = "Urgency"
    Public Const RegClientParam As String = "ClientParameter"
    Public RegWk As String
    Public RegPath As String
    Public RegPathV As String
    Public ClientParam As String
    Public Const RegMode As String = "Mode"
    Public Const RegIP As String = "IPAddress"
    Public Const RegPort As String = "PortNo"
    Public IP As String
    Public Port As String
    Public Const RegLastLogoffTarget As String = "LastLogoffTarget"
    Public Const RegLastLogoffTargetV As String = "LastLogoffTargetV"
    Public LastLogoffTarget As String   'for last logoff device
    Public LastLogoffTargetV As String   'previous last logoff taregt device
    Public Const RegLastRegPath As String = "LastRegPath"
    Public LastRegPath As String
    Public Const RegLastRegPathV As String = "LastRegPathV"
    Public LastRegPathV As String
    Public EndFlag As Boolean
    Public ProceedFlag As Boolean
    Public WkFlag As Boolean
    Public SendErrFlag As Boolean
    Public UserName As String
    Public MachineName As String
    Public TargetFileName As String
    Public TargetFilePath As String
    Public TargetDirectory As String
    Public BaseDate As Integer
    Public BaseTime As Integer
    Public BaseSeqNo As Integer
    ''' <summary>
    ''' New DateTime gives DateTime.MinValue, so BaseNow holds no real time until it is assigned.
    ''' </summary>
    Public BaseNow As New DateTime
    Public CurrentDate As Integer
    Public CurrentTime As Integer
    Public CurrentSeqNo As Integer
    Public ApPath As String
    Public CopyFilePath As String
    Public Urgency As String
    Public UrgencyV As String    'Ver1.1.2=>
    Public StabIntvl As Integer
    Public StabLoopCnt As Integer
    Public Configwk As String
    Public EndIntvl As Integer
    Public KickLoop As Integer
    Public DSEndFlag As Boolean
    Public DSLoopCnt As Integer
    Public DSSLoopCnt As Integer
    Public DSSEndFlag As Boolean
    Public DriveSensorPath As String
    Public DRExistFlag As Boolean
    Public Sub1Path As String
    Public Sub2Path As String

    ''' <summary>
    ''' Every field, including the date and time parts and the page and byte counts, is a String, so
    ''' whoever fills or reads it must convert numbers.
    ''' </summary>
    Structure LogFmt_STR
        Dim JobId As String
        Dim wYear As String
        Dim wMonth As String
        Dim wDay As String
        Dim wHour As String
        Dim wMinute As String
        Dim wSecond As String
        Dim wMilliSecond As String
        Dim PrinterName As String
        Dim MachineName As String
        Dim UserName As String
        Dim DocumentName As String
        Dim TotalPage As String
        Dim PagePrinted As String
        Dim Copies As String
        Dim DocumentBytes As String
        Dim TotalBytes As String
        Dim SheetOfPaper As String
        Dim SideOfPaper As String
    End Structure

    ''' <summary>
    ''' Three independent records share one structure type; because it is a value type, assigning
    ''' one to another copies every field.
    ''' </summary>
    Public LogFmt As LogFmt_STR
    ''' <summary>
    ''' Declared without bounds, so it is Nothing until it is ReDim'd or assigned.
    ''' </summary>
    Public LogWk() As String
    Public LogDSFmt As LogFmt_STR
    Public LogDSSFmt As LogFmt_STR
    Public ExeString As String
    Public WkNow As New DateTime
    Public WatchFlag As Boolean
End Module
