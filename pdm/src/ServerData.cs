using System;
using System.Windows.Forms;

namespace pdm
{
    internal static class ServerData
    {
        public struct AccessInfo_Str
        {
            public System.DateTime dbDateTime;
            public string DocumentName;
            public int TotalPage;
            public int PagePrinted;
            public int Copies;
            public int DocumentBytes;
            public int TotalBytes;
            public int SheetOfPaper;
            public int SideOfPaper;
            public string UU;
            public string MM;
            public string PP;
            public int IR1;
            public int IR2;
            public bool BR;
            public System.DateTime DR;
            public string SR1;
            public string SR2;
            public string TargetSection;
        }
        public const string Ext = "pdm";
        public const string RegKey = "Software\\PrintDocumentMonitor\\Server";
        public const string RegIP = "IPAddress";
        public const string RegPort = "PortNo";
        public const string regMode = "Mode";

        public static string Title1;
        public static string RegWk;
        public static string ApPath;
        public static string DBPath;
        public static string DBFullPath;
        public static string DBName;
        public static string PortNo;
        public static string Mode;

        public static AccessInfo_Str[] AccessInfoTbl;
        public static int AccessInfoTblCount;
        public static AccessInfo_Str AccessInfoWk;

        public struct SectionInfo_STR
        {
            public int SectionID;
            public string SectionName;
            public int ParentSectionID;
            public int IR;
            public bool BR;
            public string SR;
        }
        public static SectionInfo_STR[] SectionInfoTbl;
        public static int SectionInfoCnt;
        public static SectionInfo_STR SectionInfoWk;

        public struct UserInfo_STR
        {
            public int UserID;
            public string UserName;
            public int SectionCode;
            public string UserRealName;
            public int IR;
            public bool BR;
            public string SR;
        }
        public static UserInfo_STR[] UserInfoTbl;
        public static int UserInfoCnt;
        public static UserInfo_STR UserInfowk;

        public struct MachineInfo_STR
        {
            public int MachineID;
            public string MachineName;
            public int SectionCode;
            public string MachineRealName;
            public int IR;
            public bool BR;
            public string SR;
        }
        public static MachineInfo_STR[] MachineInfoTbl;
        public static int MachineInfoCnt;
        public static MachineInfo_STR MachineInfowk;

        public static int TimerTime;
        public static int TimerDay;
        public static int TimerMonth;
        public const string RegTimerTime = "RegTimerTime";
        public const string RegTimerDay = "RegTimerDay";
        public const string RegTimerMonth = "RegTimerMonth";
    }
}
