// Stand-in for JRO.JetEngine (the Jet Replication Objects COM class): CompactDatabase writes the
// compacted copy of the source database to the destination file, here with SQLite's VACUUM INTO.
using System.Data.OleDb;
using Mono.Data.Sqlite;

namespace JRO
{
    public class JetEngine
    {
        public void CompactDatabase(string SourceConnection, string DestConnection)
        {
            var destination = OleDbConnection.DataSource(DestConnection);
            using (var cn = new SqliteConnection("Data Source=" + OleDbConnection.DataSource(SourceConnection) + ";FailIfMissing=True"))
            {
                cn.Open();
                using (var cmd = cn.CreateCommand())
                {
                    cmd.CommandText = "VACUUM INTO ?";
                    cmd.Parameters.Add(new SqliteParameter { Value = destination });
                    cmd.ExecuteNonQuery();
                }
            }
        }
    }
}
