''' <summary>
''' Shared module-level state for the program: record layouts for machines, print access records,
''' sections and users, each paired with a table array, a count and a single work record. It also
''' holds the registry key and value-name constants and the database and timer settings. In
''' pdmOldDataCleanUp.vb, main fills the path fields and the timer fields, and reads the timer
''' values through GetReg using names equal to the constants here.
''' </summary>
Module ServerData
    Structure MachineInfo_STR
        Dim MachineID As Integer
        Dim MachineName As String
        Dim SectionCode As Integer
        Dim MachineRealName As String
        Dim IR As Integer
        Dim BR As Boolean
        Dim SR As String
    End Structure
    ''' <summary>
    ''' Layout of one print access record. dbDateTime shares its name with the AccessInfo column
    ''' that main's delete condition compares against.
    ''' </summary>
    Structure AccessInfo_Str
        Dim dbDateTime As Date
        Dim DocumentName As String
        Dim TotalPage As Integer
        Dim PagePrinted As Integer
        Dim Copies As Integer
        Dim DocumentBytes As Integer
        Dim TotalBytes As Integer
        Dim SheetOfPaper As Integer
        Dim SideOfPaper As Integer
        Dim UU As String
        Dim MM As String
        Dim PP As String
        Dim IR1 As Integer
        Dim IR2 As Integer
        Dim BR As Boolean
        Dim DR As Date
        Dim SR1 As String
        Dim SR2 As String
        Dim TargetSection As String
    End Structure
    Structure SectionInfo_STR
        Dim SectionID As Integer
        Dim SectionName As String
        Dim ParentSectionID As Integer
        Dim IR As Integer
        Dim BR As Boolean
        Dim SR As String
    End Structure
    Structure UserInfo_STR
        Dim UserID As Integer
        Dim UserName As String
        Dim SectionCode As Integer
        Dim UserRealName As String
        Dim IR As Integer
        Dim BR As Boolean
        Dim SR As String
    End Structure

    ''' <summary>
    ''' Matches the ".pdm" extension main uses for the database file name.
    ''' </summary>
    Public Const Ext As String = "pdm"
    Public Title1 As String
    ''' <summary>
    ''' Same string that main passes literally to GetReg and SetReg. Through GetReg it becomes the
    ''' path of a .sreg file.
    ''' </summary>
    Public Const RegKey As String = "Software\PrintDocumentMonitor\Server"
    Public Const RegIP As String = "IPAddress"
    Public Const RegPort As String = "PortNo"
    Public Const regMode As String = "Mode"

    ''' <summary>
    ''' Scratch string holding the last setting main read, before it is parsed.
    ''' </summary>
    Public RegWk As String
    Public ApPath As String
    Public DBPath As String
    Public DBFullPath As String
    Public DBName As String
    Public PortNo As String
    Public Mode As String
    Public AccessInfoTbl() As AccessInfo_Str
    Public AccessInfoTblCount As Integer
    Public AccessInfoWk As AccessInfo_Str
    Public SectionInfoTbl() As SectionInfo_STR
    Public SectionInfoCnt As Integer
    Public SectionInfoWk As SectionInfo_STR
    Public UserInfoTbl() As UserInfo_STR
    Public UserInfoCnt As Integer
    Public UserInfowk As UserInfo_STR
    Public MachineInfoTbl() As MachineInfo_STR
    Public MachineInfoCnt As Integer
    Public MachineInfowk As MachineInfo_STR
    ''' <summary>
    ''' Hour of day (0–23) compared with Now.Hour. Defaults to 3 when the setting is empty.
    ''' </summary>
    Public TimerTime As Integer
    ''' <summary>
    ''' 0 means every day. Otherwise 1–7 stands for Sunday through Saturday. Defaults to 2.
    ''' </summary>
    Public TimerDay As Integer
    ''' <summary>
    ''' Records older than this many months are deleted. Defaults to 12.
    ''' </summary>
    Public TimerMonth As Integer
    Public Const RegTimerTime As String = "RegTimerTime"
    Public Const RegTimerDay As String = "RegTimerDay"
    Public Const RegTimerMonth As String = "RegTimerMonth"

End Module
