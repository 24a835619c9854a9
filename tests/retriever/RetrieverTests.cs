using System;
using System.Diagnostics;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using pdmTests;
using Xunit;
using static pdmTests.TestEnv;

namespace pdmRetrieverTests
{
    /// <summary>pdmRetriever: records received over TCP and stored in the database.</summary>
    [Collection("programs")]
    public class RetrieverTests : IDisposable
    {
        public RetrieverTests()
        {
            ResetRegistry();
            ResetDatabase();
        }

        public void Dispose() { StopAll(); }

        /// <summary>Each test listens on a port of its own: a port that a server closed stays taken for a while.</summary>
        private static int port = 49420;

        private static Process StartServer(string lang = null)
        {
            port++;
            SetReg(ServerKey, "PortNo", port.ToString());
            return Start("pdmRetriever", lang);
        }

        internal static string Send(string record)
        {
            var limit = DateTime.Now.AddSeconds(20);
            while (true)
            {
                try
                {
                    using (var tcp = new TcpClient("127.0.0.1", port))
                    {
                        var ns = tcp.GetStream();
                        var bytes = Encoding.UTF8.GetBytes(record);
                        ns.Write(bytes, 0, bytes.Length);
                        var answer = new byte[100];
                        return Encoding.UTF8.GetString(answer, 0, ns.Read(answer, 0, answer.Length));
                    }
                }
                catch (SocketException) when (DateTime.Now < limit)
                {
                    Thread.Sleep(300);
                }
            }
        }

        internal static string Record(string user, string machine = "PC1", string printer = "Printer1", string document = "doc.txt", string second = "05")
        {
            return string.Join("\t", "7", "2026", "11", "03", "09", "15", second, "120", printer, machine, user, document, "2", "2", "1", "1000", "2000", "9", "1");
        }

        [Fact]
        public void Stores_each_record_once_with_its_names_then_ends_on_request()
        {
            var server = StartServer(DayFirst);
            Assert.Equal("OK", Send(Record("user1")));
            Assert.Equal("OK", Send(Record("user1")));
            Assert.Equal("OK", Send(Record("o'neil", "PC2", "Printer2", "report.xls", "06")));
            Assert.Equal("OK", Send("7\t2026\t11\t03\t09\t15\t07\t0\t\tPC2\tuser2"));

            Assert.Equal("2026-11-03 09:15:05|doc.txt|2|9|1|user1|PC1|Printer1\n" +
                         "2026-11-03 09:15:06|report.xls|2|9|1|o'neil|PC2|Printer2\n" +
                         "2026-11-03 09:15:07|||||user2|PC2|",
                Sql("SELECT dbDateTime, DocumentName, TotalPage, SheetOfPaper, SideOfPaper, UU, MM, PP FROM AccessInfo ORDER BY dbDateTime"));
            Assert.Equal("1|user1|user1\n2|o'neil|o'neil\n3|user2|user2", Sql("SELECT UserID, UserName, UserRealName FROM UserInfo"));
            Assert.Equal("PC1\nPC2", Sql("SELECT MachineName FROM MachineInfo"));
            Assert.Equal("Printer1\nPrinter2", Sql("SELECT PrinterName FROM PrinterInfo"));
            Assert.NotEqual("", GetReg(ServerKey, "LatestKickTime"));
            Assert.True(Running("pdmOldDataCleanUp"));

            SetReg(ServerKey, "EndRequest", "1");
            Assert.True(server.WaitForExit(30000));
            Assert.False(Running("pdmOldDataCleanUp"));
            Assert.Equal("0", GetReg(ServerKey, "EndRequest"));
            Assert.Equal("0", GetReg(ServerKey, "CleanUpEndRequerst"));
        }

        [Fact]
        public void Names_are_cut_to_their_byte_limits()
        {
            StartServer();
            var kana = new string('あ', 200);
            Assert.Equal("OK", Send(Record(kana, kana, kana, new string('a', 300))));
            Assert.Equal("16|16|32|255", Sql("SELECT length(UU), length(MM), length(PP), length(DocumentName) FROM AccessInfo"));
            Assert.Equal("16", Sql("SELECT length(UserName) FROM UserInfo"));
        }

        [Fact]
        public void Ends_only_once_the_clean_up_has_finished_its_work()
        {
            var server = StartServer();
            Assert.Equal("OK", Send(Record("user1")));
            SetReg(ServerKey, "CleanUpworking", "1");
            SetReg(ServerKey, "EndRequest", "1");
            Assert.True(WaitFor(() => GetReg(ServerKey, "CleanUpEndRequerst") == "1", 20));
            Assert.False(server.WaitForExit(5000));
            SetReg(ServerKey, "CleanUpworking", "0");
            Assert.True(server.WaitForExit(20000));
        }
    }
}
