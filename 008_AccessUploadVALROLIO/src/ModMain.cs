using System;
using System.IO;
using System.Text;
using System.Web.Script.Serialization;
using System.Windows.Forms;
using DataTool;

namespace AccessUpload_VALROLIO
{
    static class ModMain
    {
        public static string gXMLSettingFile;
        public static DBDetial gDBDetial;

        /// <summary>
        /// Loads the database details from Setting.xml beside the program and returns whether the
        /// database answers; the My application starts FrmAutoUpload only then.
        /// </summary>
        public static bool Main()
        {
            gXMLSettingFile = Path.Combine(Application.StartupPath, "Setting.xml");
            gDBDetial = GetDBDetialBySetting();
            SqlServer.connectionString = SqlServer.GetConnectionString(gDBDetial);
            try
            {
                using (var db = SqlServer.GetClientDB())
                    db.Connection.Open();
                return true;
            }
            catch (Exception ex)
            {
                MsgBoxErr("数据库连接失败！" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// The value "DBDetial" of Setting.xml is Base64 of UTF-8 JSON; a missing or unreadable value
        /// gives the defaults.
        /// </summary>
        public static DBDetial GetDBDetialBySetting()
        {
            var d = new DBDetial { CheckType = 1, DBName = "Card3500", ServerIP = "(local)", User = "sa", Password = "123" };
            string sValue = GetXMLSettring("DBDetial");
            if (string.IsNullOrEmpty(sValue))
                return d;
            try
            {
                return new JavaScriptSerializer().Deserialize<DBDetial>(Encoding.UTF8.GetString(Convert.FromBase64String(sValue)));
            }
            catch (Exception)
            {
                return d;
            }
        }

        public static string GetXMLSettring(string sKey)
        {
            if (!File.Exists(gXMLSettingFile))
                return string.Empty;
            var o = new XMLOpt();
            o.LoadXMLOnFile(gXMLSettingFile);
            o.SelectDocumentElement("Setting");
            o.SelectElement("Values");
            return o.GetValue(sKey, "");
        }

        public static void MsgBoxErr(string sErr)
        {
            MessageBox.Show(sErr, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }
}
