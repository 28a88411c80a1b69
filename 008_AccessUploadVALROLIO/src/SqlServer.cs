namespace AccessUpload_VALROLIO
{
    /// <summary>The database of the uploader: ClownFish's "SQLServer" connection, as in its VB siblings.</summary>
    public class SqlServer
    {
        /// <summary>Set by ModMain.Main from the database details; GetClientDB reads it.</summary>
        public static string connectionString;

        static SqlServer()
        {
            ClownFish.DbHelper.DefaultCommandKind = ClownFish.CommandKind.SqlTextWithParams;
            ClownFish.DbContextDefaultSetting.ListResultCapacity = 100;
            ClownFish.DbContext.RegisterDbConnectionInfo("SQLServer", "System.Data.SqlClient", "@", "server=(local);database=card3500;uid=sa;password=YOUR_PASSWORD;");
        }

        public static ClownFish.DbContext GetClientDB()
        {
            return new ClownFish.DbContext("SQLServer", connectionString, false);
        }

        /// <summary>A SQL Server login from the details; with no user name, a Windows login.</summary>
        public static string GetConnectionString(DBDetial d)
        {
            var b = new System.Data.SqlClient.SqlConnectionStringBuilder();
            b.ConnectTimeout = 10;
            b.DataSource = d.ServerIP;
            b.InitialCatalog = d.DBName;
            if (string.IsNullOrEmpty(d.User))
                b.IntegratedSecurity = true;
            else
            {
                b.UserID = d.User;
                b.Password = d.Password;
            }
            return b.ConnectionString;
        }
    }
}
