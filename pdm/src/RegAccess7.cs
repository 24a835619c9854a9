using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using Microsoft.Win32;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Forms;

namespace pdm
{
    internal static class RegAccess7
    {
        const string RegSection = "REG";

        [DllImport("KERNEL32.DLL", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true, EntryPoint = "WritePrivateProfileStringA")]
        public static extern int WritePrivateProfileString([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpAppName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpKeyName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpString, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);

        [DllImport("KERNEL32.DLL", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true, EntryPoint = "GetPrivateProfileStringA")]
        public static extern int GetPrivateProfileString([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpAppName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpKeyName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpDefault, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpReturnedString, int nSize, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);

        //
        // iniファイルの情報を一個単位で読み込む
        //
        private static string GetIni(string ApName, string KeyName, string Defaults, string Filename)
        {
            string Rslt = "";

            //
            // エラーが発生したら、規定値として空文字を返すようにする
            //
            try
            {
                var returnedString = Strings.Space(255);
                GetPrivateProfileString(ref ApName, ref KeyName, ref Defaults, ref returnedString, Strings.Len(returnedString), ref Filename);
                Rslt = Strings.Left(returnedString, Strings.InStr(returnedString, "\0") - 1);
            }
            catch
            {
            }

            return Rslt;
        }

        //
        // iniファイルの情報を一個単位で書き込む
        //
        private static void PutIni(string ApName, string KeyName, string Param, string Filename, ref bool Rslt)
        {
            Rslt = true;

            //
            // エラーが発生したら、偽を返す
            //
            try
            {
                WritePrivateProfileString(ref ApName, ref KeyName, ref Param, ref Filename);
            }
            catch
            {
                Rslt = false;
            }

            return;
        }

        public static string GetReg(ref string key, ref string nm)
        {
            string RegPath;
            string Rslt = "";                                   // 戻り値(レジストリ登録情報)

            //
            // ファイル名作成
            //
            RegPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\" + key + ".sreg";

            //
            // ファイル存在確認
            //
            if (!File.Exists(RegPath))
            {
                return Rslt;
            }

            //
            // 読込
            //
            Rslt = GetIni(RegSection, nm, "", RegPath);

            return Rslt;
        }

        public static string GetRegX(ref string key, ref string nm)
        {
            RegistryKey rk = Registry.CurrentUser.OpenSubKey(key, false);

            string Rslt = "";
            if (rk == null)
            {
                return Rslt;
            }else
            {
                string ret = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(rk.GetValue(nm));
                if (Operators.CompareString(ret, null, false)!= 0)
                {
                    Rslt = ret;
                }
            }

            rk.Close();
            return Rslt;
        }

        public static bool SetReg(ref string key, ref string nm, ref string data)
        {
            bool Rslt = false;                              // 戻り値(書込み処理結果)
            string RegPath;                                 // レジストリのパス

            //
            // ファイル名作成
            //
            RegPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\" + key + ".sreg";

            //
            // ファイル存在確認
            //
            if (!(File.Exists(RegPath)))
            {
                //
                // フォルダ存在確認、フォルダ作成
                //
                if (!(Directory.Exists(Directory.GetParent(RegPath).ToString())))
                {
                    Directory.CreateDirectory(Directory.GetParent(RegPath).ToString());
                }

                //
                // ファイル作成
                //
                using (FileStream fl=File.Create(RegPath))
                {
                    // Access Right changes
                    AccessRightChange(RegPath);
                }
                Application.DoEvents();
            }

            //
            // 書込み
            //
            PutIni(RegSection, nm, data, RegPath, ref Rslt);

            return Rslt;
        }


        /// <summary> 
        /// アクセス権の変更
        /// </summary> 
        /// <param name="Path">任意のパス情報</param> 
        public static void AccessRightChange(string Path)
        {

            FileInfo fi = new FileInfo(Path);

            try
            {
                FileSecurity fs = fi.GetAccessControl();
                FileSystemAccessRule fRule = new FileSystemAccessRule(
                    "Everyone",
                    FileSystemRights.FullControl,
                    AccessControlType.Allow);

                fs.AddAccessRule(fRule);
                fi.SetAccessControl(fs);

            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

            fi = null;
        }

        public static bool SetRegX(ref string key, ref string nm, ref string data)
        {
            RegistryKey rk;
            rk = Registry.CurrentUser.CreateSubKey(key);
            rk.SetValue(nm, data);
            rk.Close();

            return true;
        }

        public static bool DeleteReg(ref string key, ref string nm)
        {
            bool Rslt = true;

            if (Operators.CompareString(GetReg(ref key, ref nm), "", false)== 0)
            {
            }else
            {
                string data = "";
                Rslt = SetReg(ref key, ref nm, ref data);
            }

            return Rslt;
        }

        public static bool DeleteRegX(ref string key, ref string nm)
        {
            bool Rslt = false;

            try
            {
                RegistryKey rk = Registry.CurrentUser.OpenSubKey(key, true);
                rk.DeleteValue(nm, false);
                rk.DeleteSubKey(nm, false);
                Rslt = true;
                rk.Close();
            }
            catch
            {
            }

            return Rslt;
        }

    }
}
