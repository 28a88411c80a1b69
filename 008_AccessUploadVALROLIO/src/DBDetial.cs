/*
 * A plain holder for a database server address, name and login, plus the CheckType collection
 * mode.
 */
namespace AccessUpload_VALROLIO
{
    public class DBDetial
    {

        // 采集参数；1=旧版采集，2=新版采集
        public int CheckType;

        public string ServerIP;
        public string DBName;
        public string User;
        public string Password;
        public DBDetial()
        {
        }
    }

}
