namespace pdm
{
    internal static class RetrieverData
    {
        public const string Endrequest = "EndRequest";
        public static int Port;
        public static bool EndFlag;
        public static bool ProceedFlag;

        public struct LogFmt_STR
        {
            public string JobId;
            public string wYear;
            public string wMonth;
            public string wDay;
            public string wHour;
            public string wMinute;
            public string wSecond;
            public string wMilliSecond;
            public string PrinterName;
            public string MachineName;
            public string UserName;
            public string DocumentName;
            public string TotalPage;
            public string PagePrinted;
            public string Copies;
            public string DocumentBytes;
            public string TotalBytes;
            public string SheetOfPaper;
            public string SideOfPaper;
        }

        public static string[] LogWk;

        public static int ProceedCounter;

    }
}
