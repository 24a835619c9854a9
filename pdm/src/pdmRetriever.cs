using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Net.Sockets;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace pdm
{
    internal static partial class pdmRetriever
    {
        private static Socket mySock;
        private static TcpListener tcpL;
        private static Thread tMain;
        private static System.Threading.Mutex Receivemtx = new System.Threading.Mutex();

        [STAThread]
        public static void Main()
        {
            int ProcessID = 0;
            string key;
            string nm;
            string data;
            string exeName;

            if (Microsoft.VisualBasic.Information.UBound(Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)) != 0)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.EndApp();
            }

            key = "Software\\PrintDocumentMonitor\\Server";
            nm = "LatestKickTime";
            data = Microsoft.VisualBasic.Strings.Format(Microsoft.VisualBasic.DateAndTime.Now, "");
            RegAccess7.SetReg(ref key, ref nm, ref data);
            NetParamGet();

            //
            // パスの設定
            //
            ServerData.ApPath = System.Windows.Forms.Application.StartupPath;
            ServerData.DBPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\PrintDocumentMonitor";
            ServerData.DBFullPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\PrintDocumentMonitor\\pdmDatabase.pdm";
            ServerData.DBName = "pdmDatabase";

            RetrieverData.EndFlag = false;
            RetrieverData.ProceedFlag = false;
            RetrieverData.ProceedCounter = 0;
            //
            // Cleanup の起動
            //
            string exePath = ServerData.ApPath + "\\pdmOldDataCleanUp.exe";
            ProcessFork(true, exePath, "pdmOldDataCleanUp.exe");

            tcpL = new TcpListener(RetrieverData.Port);
            tcpL.Start();
            tMain = new Thread(new ThreadStart(waitConnect));
            tMain.Start();
            //
            // cleanup watch
            //
            Thread t = new Thread(new ThreadStart(OldDataCleanUpWatchThread));
            t.IsBackground = true;
            t.Start();

            //
            // main loop
            //
            while (true)
            {
                key = "Software\\PrintDocumentMonitor\\Server";
                nm = "EndRequest";
                if (String.Compare(RegAccess7.GetReg(ref key, ref nm), "1", false) == 0)
                {
                    RetrieverData.EndFlag = true;

                    key = "Software\\PrintDocumentMonitor\\Server";
                    nm = "EndRequest";
                    data = "0";
                    RegAccess7.SetReg(ref key, ref nm, ref data);

                    key = "Software\\PrintDocumentMonitor\\Server";
                    nm = "CleanUpEndRequerst";
                    data = "1";
                    RegAccess7.SetReg(ref key, ref nm, ref data);

                    while (true)
                    {
                        bool endReady = RetrieverData.EndFlag & !RetrieverData.ProceedFlag;
                        key = "Software\\PrintDocumentMonitor\\Server";
                        nm = "CleanUpworking";
                        if (endReady & String.Compare(RegAccess7.GetReg(ref key, ref nm), "1", false) != 0)
                        {
                            exeName = "pdmOldDataCleanUp.exe";
                            if (pdmRetriever.ProcessAliveCheck(ref exeName, Strings.Len("pdmOldDataCleanUp.exe"), ref ProcessID))
                            {
                                // Kill
                                var p = Process.GetProcessById(ProcessID);
                                p.Kill();
                                p.WaitForExit();
                            }

                            key = "Software\\PrintDocumentMonitor\\Server";
                            nm = "CleanUpEndRequerst";
                            data = "0";
                            RegAccess7.SetReg(ref key, ref nm, ref data);
                            tMain.Abort();
                            tcpL.Stop();

                            Microsoft.VisualBasic.CompilerServices.ProjectData.EndApp();
                        }
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                System.Threading.Thread.Sleep(3000);
            }
        }

        ///
        /// <summary>
        ///     クライアントからの接続を待ち、接続があればReceiveを起動する
        /// </summary>
        /// 
        private static void waitConnect()
        {
            while (true)
            {
                mySock = tcpL.AcceptSocket();
                if (mySock.Connected & !RetrieverData.EndFlag)
                {
                    //クライアントから送られたデータを受信
                    System.Threading.Thread t = new Thread(new ThreadStart(Receive));
                    t.IsBackground = true;
                    t.Start();
                }
            }
        }

        private static void Receive()
        {
            bool Disconnected = false;
            UTF8Encoding enc = new UTF8Encoding();
            MemoryStream ms;

            NetworkStream ns = new NetworkStream(mySock);
            ms = new System.IO.MemoryStream();
            //
            // バッファリングのため、+1 してジャストの領域を確保しない
            // 
            byte[] resBytes = new byte[4096 + 1];

            if (RetrieverData.EndFlag)
            {
                return;
            }
            Receivemtx.WaitOne();
            RetrieverData.ProceedFlag = true;
            RetrieverData.ProceedCounter++;
            Receivemtx.ReleaseMutex();

            try
            {
                do
                {
                    //データの一部を受信する
                    int resSize = ns.Read(resBytes, 0, resBytes.Length);
                    //Readが0を返した時はクライアントが切断したと判断
                    if (resSize == 0)
                    {
                        Disconnected = true;
                        break;
                    }
                    //受信したデータを蓄積する
                    ms.Write(resBytes, 0, resSize);
                    //まだ受信していないデータがあるかを調べる
                } while (ns.DataAvailable);
                //受信したデータを文字列に変換
                if (!Disconnected)
                {
                    string resMsg = enc.GetString(ms.ToArray());
                    string Rcode = "OK";

                    Receivemtx.WaitOne();
                    DBStore(resMsg, ref Rcode);
                    Receivemtx.ReleaseMutex();

                    byte[] retBytes = enc.GetBytes(Rcode);

                    //データを送信する
                    ns.Write(retBytes, 0, retBytes.Length);
                    ns.Flush();
                }
            }
            catch (Exception)
            {
            }
            //閉じる
            ms.Close();
            ns.Close();
            Receivemtx.WaitOne();
            RetrieverData.ProceedCounter--;
            if (RetrieverData.ProceedCounter <= 0) RetrieverData.ProceedFlag = false;
            Receivemtx.ReleaseMutex();
        }

        private static void DBStore(string resMsg, ref string Rcode)
        {
            string SQLString;
            OleDbCommand DBcmd = null;
            OleDbConnection DBcon = new OleDbConnection();
            OleDbDataReader DBreader = null;
            string checkString;
            int recCnt;
            int i = 0;
            RetrieverData.LogFmt_STR LogFmt;
            string[] log;

            log = Strings.Split(resMsg, "\t");
            if (log.Length < 19)                                                  // バージョンアップ時のデータ後方互換性 対応
            {
                int oldLength = log.Length;
                log = (string[])Microsoft.VisualBasic.CompilerServices.Utils.CopyArray(log, new string[19]);
                for (int j = oldLength; j <= 18; j++)
                {
                    log[j] = "";
                }
            }

            LogFmt.JobId = log[0];
            LogFmt.wYear = log[1];
            LogFmt.wMonth = log[2];
            LogFmt.wDay = log[3];
            LogFmt.wHour = log[4];
            LogFmt.wMinute = log[5];
            LogFmt.wSecond = log[6];
            LogFmt.wMilliSecond = log[7];
            LogFmt.PrinterName = log[8];
            LogFmt.MachineName = log[9];
            LogFmt.UserName = log[10];
            LogFmt.DocumentName = log[11];
            LogFmt.TotalPage = log[12];
            LogFmt.PagePrinted = log[13];
            LogFmt.Copies = log[14];
            LogFmt.DocumentBytes = log[15];
            LogFmt.TotalBytes = log[16];
            LogFmt.SheetOfPaper = log[17];
            LogFmt.SideOfPaper = log[18];

            //
            // スペースはタブに置き換わっている等の場合のため制限をつける
            //
            if (pdmRetriever.LenB(LogFmt.UserName) > 32)
            {
                LogFmt.UserName = pdmRetriever.MidB(LogFmt.UserName, 1, 32);
            }
            LogFmt.UserName = LogFmt.UserName.Replace("'", "''");
            if (pdmRetriever.LenB(LogFmt.MachineName) > 32)
            {
                LogFmt.MachineName = pdmRetriever.MidB(LogFmt.MachineName, 1, 32);
            }
            LogFmt.MachineName = LogFmt.MachineName.Replace("'", "''");

            if (pdmRetriever.LenB(LogFmt.PrinterName) > 64)
            {
                LogFmt.PrinterName = pdmRetriever.MidB(LogFmt.PrinterName, 1, 64);
            }
            LogFmt.PrinterName = LogFmt.PrinterName.Replace("'", "''");

            if (pdmRetriever.LenB(LogFmt.DocumentName) > 255)
            {
                LogFmt.DocumentName = pdmRetriever.MidB(LogFmt.DocumentName, 1, 255);
            }
            LogFmt.DocumentName = LogFmt.DocumentName.Replace("'", "''");

            if (!(MultiDBFunction.DBOpen1(ref DBcon, ServerData.DBName, ServerData.DBPath, "601", ref i)))
            {
                return;
            }
            //
            // データベースへ追記
            //
            SQLString = "";
            string SQLValues = "";
            try
            {
                checkString = "";
                AccessInfoSQL(LogFmt, ref SQLString, ref SQLValues, ref checkString);
            }
            catch (Exception)
            {
                MultiDBFunction.DBClose1(ref DBcon, "619", ref i);
                return;
            }

            recCnt = 0;
            if (!(DBFunctionPdmR.RecordCountGet(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "AccessInfo", checkString, ref recCnt, "6011")))
            {
                MultiDBFunction.DBClose1(ref DBcon, "603", ref i);
                return;
            }

            if (recCnt > 0)
            {
                MultiDBFunction.DBClose1(ref DBcon, "6031", ref i);
                Rcode = "OK";
                return;
            }
            if (!(DBFunctionPdmR.RecordInsert(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "AccessInfo", SQLString, SQLValues, "602")))
            {
                MultiDBFunction.DBClose1(ref DBcon, "603", ref i);
                return;
            }

            if (String.Compare(LogFmt.UserName, "", false) != 0)
            {
                checkString = "UserName = '" + LogFmt.UserName + "'";
                if (!(DBFunctionPdmR.RecordCountGet(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "UserInfo", checkString, ref recCnt, "604")))
                {
                    MultiDBFunction.DBClose1(ref DBcon, "605", ref i);
                    return;
                }
                if (recCnt == 0)
                {
                    SQLString = "";
                    SQLValues = "";
                    UserInfoSQL(LogFmt, ref SQLString, ref SQLValues);
                    if (!(DBFunctionPdmR.RecordInsert(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "UserInfo", SQLString, SQLValues, "606")))
                    {
                        MultiDBFunction.DBClose1(ref DBcon, "607", ref i);
                        return;
                    }
                }
            }

            if (String.Compare(LogFmt.MachineName, "", false) != 0)
            {
                checkString = "MachineName = '" + LogFmt.MachineName + "'";
                if (!DBFunctionPdmR.RecordCountGet(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "MachineInfo", checkString, ref recCnt, "608"))
                {
                    MultiDBFunction.DBClose1(ref DBcon, "609", ref i);
                    return;
                }
                if (recCnt == 0)
                {
                    SQLString = "";
                    SQLValues = "";
                    MachineInfoSQL(LogFmt, ref SQLString, ref SQLValues);
                    if (!(DBFunctionPdmR.RecordInsert(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "MachineInfo", SQLString, SQLValues, "610")))
                    {
                        MultiDBFunction.DBClose1(ref DBcon, "611", ref i);
                        return;
                    }
                }
            }

            if (String.Compare(LogFmt.PrinterName, "", false) != 0)
            {
                checkString = "PrinterName = '" + LogFmt.PrinterName + "'";
                if (!(DBFunctionPdmR.RecordCountGet(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "PrinterInfo", checkString, ref recCnt, "634")))
                {
                    MultiDBFunction.DBClose1(ref DBcon, "635", ref i);
                    return;
                }
                if (recCnt == 0)
                {
                    SQLString = "";
                    SQLValues = "";
                    PrinterInfoSQL(LogFmt, ref SQLString, ref SQLValues);
                    if (!(DBFunctionPdmR.RecordInsert(ref DBcon, ref DBcmd, ref DBreader, ServerData.DBName, "PrinterInfo", SQLString, SQLValues, "636")))
                    {
                        MultiDBFunction.DBClose1(ref DBcon, "637", ref i);
                        return;
                    }
                }
            }

            MultiDBFunction.DBClose1(ref DBcon, "612", ref i);

            Rcode = "OK";
            return;
        }

        private static void UserInfoSQL(RetrieverData.LogFmt_STR LogFmt, ref string Field, ref string Value)
        {
            Field = "UserName, SectionCode, UserRealName, IR, BR, SR";
            if (String.Compare(LogFmt.UserName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.UserName + "', ";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            Value = Value + "0, ";                  // SectionCode
            if (String.Compare(LogFmt.UserName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.UserName + "', ";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            Value = Value + "0, FALSE, NULL";       // IR, BR, SR
        }

        private static void MachineInfoSQL(RetrieverData.LogFmt_STR LogFmt, ref string Field, ref string Value)
        {
            Field = "MachineName, SectionCode, MachineRealName, IR, BR, SR";
            if (String.Compare(LogFmt.MachineName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.MachineName + "', ";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            Value = Value + "0, ";                      // SectionCode
            if (String.Compare(LogFmt.MachineName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.MachineName + "', ";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            Value = Value + "0, FALSE, NULL";           // IR, BR, SR
        }

        private static void PrinterInfoSQL(RetrieverData.LogFmt_STR LogFmt, ref string Field, ref string Value)
        {
            Field = "PrinterName, ParentPrinterID, GroupPrinterID, CommonPrinterName, IR, BR, SR";
            if (String.Compare(LogFmt.PrinterName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.PrinterName + "', ";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            Value = Value + "0, 0, NULL, ";             // ParentPrinterID, GroupPrinterID, CommonPrinterName
            Value = Value + "0, FALSE, NULL";           // IR, BR, SR
        }

        private static void AccessInfoSQL(RetrieverData.LogFmt_STR LogFmt, ref string Field, ref string Value, ref string checkString)
        {
            Field = "dbDateTime, DocumentName, TotalPage, PagePrinted, Copies, DocumentBytes, TotalBytes, SheetOfPaper, SideOfPaper, UU, MM, PP, IR1, IR2, BR, DR, SR1, SR2";

            string DateString = LogFmt.wYear + "/" + LogFmt.wMonth + "/" + LogFmt.wDay + " " + LogFmt.wHour + ":" + LogFmt.wMinute + ":" + LogFmt.wSecond;
            DateTime dt = DateTime.Parse(DateString);
            Value = Value + "'" + Strings.Format(dt, "") + "', ";
            checkString = "dbDateTime = #" + dt.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "#";

            if (String.Compare(LogFmt.DocumentName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.DocumentName + "', ";
                checkString = checkString + " AND DocumentName = '" + LogFmt.DocumentName + "'";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            Value = Value + NumericSQL(LogFmt.TotalPage) + ", ";
            Value = Value + NumericSQL(LogFmt.PagePrinted) + ", ";
            Value = Value + NumericSQL(LogFmt.Copies) + ", ";
            Value = Value + NumericSQL(LogFmt.DocumentBytes) + ", ";
            Value = Value + NumericSQL(LogFmt.TotalBytes) + ", ";
            Value = Value + NumericSQL(LogFmt.SheetOfPaper) + ", ";
            Value = Value + NumericSQL(LogFmt.SideOfPaper) + ", ";

            if (String.Compare(LogFmt.UserName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.UserName + "', ";
                checkString = checkString + " AND UU = '" + LogFmt.UserName + "'";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            if (String.Compare(LogFmt.MachineName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.MachineName + "', ";
                checkString = checkString + " AND MM = '" + LogFmt.MachineName + "'";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            if (String.Compare(LogFmt.PrinterName, "", false) != 0)
            {
                Value = Value + "'" + LogFmt.PrinterName + "', ";
                checkString = checkString + " AND PP = '" + LogFmt.PrinterName + "'";
            }
            else
            {
                Value = Value + "NULL, ";
            }
            Value = Value + "0, 0, FALSE, ";                // IR1, IR2, BR
            Value = Value + "'" + Strings.Format(Microsoft.VisualBasic.DateAndTime.Now, "") + "', ";        // DR
            Value = Value + "NULL, NULL";                   // SR1, SR2

            return;
        }

        //
        // 数値項目のみSQLへ渡す
        //
        private static string NumericSQL(string Value)
        {
            long num;
            if (long.TryParse(Value, out num))
            {
                return num.ToString(System.Globalization.CultureInfo.InvariantCulture);
            }
            return "NULL";
        }

        //
        // Cleanup の起動
        //
        private static void OldDataCleanUpWatchThread()
        {
            int PID = 0;
            while (true)
            {
                string exeName = "pdmOldDataCleanUp.exe";
                if (!(ProcessAliveCheck(ref exeName, Strings.Len("pdmOldDataCleanUp.exe"), ref PID)))
                {
                    if (!(RetrieverData.EndFlag))
                    {
                        string exePath = ServerData.ApPath + "\\pdmOldDataCleanUp.exe";
                        ProcessFork(true, exePath, "pdmOldDataCleanUp.exe");
                    }
                }
                System.Threading.Thread.Sleep(10 * 60 * 1000);
            }
        }

        public static void NetParamGet()
        {
            int val;

            // サーバー受信ポート
            ServerData.PortNo = "49400";
            string key = "Software\\PrintDocumentMonitor\\Server";
            string nm = "PortNo";
            ServerData.RegWk = RegAccess7.GetReg(ref key, ref nm);
            if (ServerData.RegWk != "" && Versioned.IsNumeric(ServerData.RegWk))
            {
                val = int.Parse(ServerData.RegWk);
                if (val >= 1 & val <= 65535)
                {
                    ServerData.PortNo = ServerData.RegWk;
                }
            }
            RetrieverData.Port = int.Parse(ServerData.PortNo);

            return;
        }

        public static bool ProcessAliveCheck(ref string myName, int ExeLength, ref int ProcessID)
        {
            bool Rslt;
            Process[] allProc = Process.GetProcessesByName(Strings.Mid(myName, 1, ExeLength - 4));

            Rslt = false;
            foreach(Process check in allProc)
            {
                if (Operators.CompareString(check.ProcessName, Strings.Mid(myName, 1, ExeLength - 4), false) == 0)
                {
                    ProcessID = check.Id;
                    Rslt = true;
                    break;
                }
            }
            return Rslt;
        }

        public static string MidB(string str, int Start, int Length = 0)
        {
            byte[] bData;
            int len;

            if (String.Compare(str, "", false) == 0)
            {
                return "";
            }

            len = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(str) - Start + 1;
            if (Length == 0 || Length > len)
            {
                Length = len;
            }

            bData = new byte[Length];
            var sjis = System.Text.Encoding.GetEncoding("Shift-JIS");
            Array.Copy(sjis.GetBytes(str), Start - 1, bData, 0, Length);
            string Rslt = sjis.GetString(bData);
            int len2 = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(Rslt) - Start + 1;

            if (Strings.Asc(Strings.Right(Rslt, 1)) == 0)
            {
                return Rslt.Substring(0, Rslt.Length - 1);
            }
            if (Length == (len2 - 1))
            {
                return Rslt.Substring(0, Rslt.Length - 1);
            }

            return Rslt;

        }

        public static int LenB(string strValue)
        {
            return System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strValue);
        }
    }
}
