using System.Diagnostics;
using System.Threading;

namespace pdm
{
    internal static partial class pdmRetriever
    {
        //
        // Fork が真なら ExePath を起動し、偽なら名前で見つけたプロセスを止める。
        // 既にその状態なら何もしない。その後、状態を 100 ms 毎に 10 回まで確かめる
        //
        private static void ProcessFork(bool Fork, string ExePath, string ExeName)
        {
            int ProcessID = 0;
            if (ProcessAliveCheck(ref ExeName, ExeName.Length, ref ProcessID) == Fork)
            {
                return;
            }
            if (Fork)
            {
                Process.Start(ExePath);
            }
            else
            {
                try
                {
                    Process.GetProcessById(ProcessID).Kill();
                }
                catch
                {
                }
            }
            for (int i = 1; i <= 10; i++)
            {
                if (ProcessAliveCheck(ref ExeName, ExeName.Length, ref ProcessID) == Fork)
                {
                    return;
                }
                Thread.Sleep(100);
            }
        }
    }
}
