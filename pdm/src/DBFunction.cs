using System;
using System.Data.OleDb;
using System.Windows.Forms;

namespace pdm
{
    //
    // データベースの接続と切断
    //
    internal static class MultiDBFunction
    {
        public static bool DBOpen1(ref OleDbConnection cn, string DBName, string DBPath, string Sno, ref int Rslt)
        {
            try
            {
                cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='<DB_PASSWORD>';Data Source=" + DBPath + "\\" + DBName + "." + ServerData.Ext;
                cn.Open();
                Rslt = 0;
                return true;
            }
            catch (Exception ex)
            {
                Rslt = 1;
                DBFunctionPdmR.DBError(Sno, ex);
                return false;
            }
        }

        public static bool DBClose1(ref OleDbConnection cn, string Sno, ref int Rslt)
        {
            try
            {
                cn.Close();
                Rslt = 0;
                return true;
            }
            catch (Exception ex)
            {
                Rslt = 1;
                DBFunctionPdmR.DBError(Sno, ex);
                return false;
            }
        }
    }

    //
    // レコードの件数取得と追加。失敗は呼び出し元のコード(Sno)で知らせ、偽を返す
    //
    internal static class DBFunctionPdmR
    {
        internal static void DBError(string Sno, Exception ex)
        {
            MessageBox.Show("データベースエラー(" + Sno + ")\r\n" + ex.Message, ServerData.Title1);
        }

        public static bool RecordCountGet(ref OleDbConnection cn, ref OleDbCommand cmd, ref OleDbDataReader dr, string DBName, string Table, string SQLWhere, ref int RecCnt, string Sno)
        {
            try
            {
                cmd = new OleDbCommand("SELECT COUNT(*) FROM " + Table + (SQLWhere == "" ? "" : " WHERE " + SQLWhere), cn);
                RecCnt = Convert.ToInt32(cmd.ExecuteScalar());
                return true;
            }
            catch (Exception ex)
            {
                DBError(Sno, ex);
                return false;
            }
        }

        public static bool RecordInsert(ref OleDbConnection cn, ref OleDbCommand cmd, ref OleDbDataReader dr, string DBName, string Table, string Fields, string Values, string Sno)
        {
            try
            {
                cmd = new OleDbCommand("INSERT INTO " + Table + " (" + Fields + ") VALUES (" + Values + ")", cn);
                cmd.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                DBError(Sno, ex);
                return false;
            }
        }
    }
}
