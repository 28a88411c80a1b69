/*
 * Runs BLL and FrmAutoUpload end to end against a real server process. Each test instance starts
 * its own SqlStandIn, points SqlServer.connectionString at it and loads Sample.sql before the test
 * body runs, and Dispose stops the process afterwards. xUnit creates a new class instance for each
 * Fact, so every test starts from a freshly loaded database. A test that deletes or marks records
 * therefore leaves the others untouched.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using AccessUpload_VALROLIO.Model;
using Xunit;

namespace AccessUpload_VALROLIO.Tests
{
    /// <summary>008's jobs through BLL against the SQL Server stand-in's sample Card3500 database.</summary>
    public class BLLTests : IDisposable
    {
        private readonly SqlStandIn mServer = SqlStandIn.Start();

        public BLLTests()
        {
            // Set before any BLL is built, because SqlServer.GetClientDB reads this static field.
            // The window test depends on it too, since the form's Load handler builds a BLL.
            SqlServer.connectionString = mServer.ConnectionString();
            // Walks up from the test output folder to the one holding CardSystem.slnx, so
            // Sample.sql is found however deep the build output lies.
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!System.IO.File.Exists(System.IO.Path.Combine(dir, "CardSystem.slnx")))
                dir = System.IO.Path.GetDirectoryName(dir.TrimEnd(System.IO.Path.DirectorySeparatorChar));
            Exec(System.IO.File.ReadAllText(System.IO.Path.Combine(dir, "008_AccessUploadVALROLIO", "Sample.sql")));
        }

        public void Dispose()
        {
            mServer.Dispose();
        }

        private void Exec(string sql)
        {
            using (var c = new SqlConnection(mServer.ConnectionString()))
            {
                c.Open();
                using (var cmd = new SqlCommand(sql, c)) cmd.ExecuteNonQuery();
            }
        }

        [Fact]
        public void AdminUserAndVersion()
        {
            using (var bll = new BLL())
            {
                // Expects the sample's admin row and version number; Trim lets the checks pass
                // even if the stored text is padded.
                UserDetial u = bll.GetAdminUserDetial();
                Assert.Equal(1, u.UserID);
                Assert.Equal("admin", u.UserName.Trim());
                Assert.Equal("1234", u.UserPassword.Trim());
                Assert.Equal(20170, bll.GetCard3500Ver());
            }
        }

        [Fact]
        public void WebDetailsAreUpdatedWhereTheyExistAndInsertedWhereNot()
        {
            using (var bll = new BLL())
            {
                // The sample has no project key row, so the insert path is tested first and the
                // update path after it, in the same order butSave_Click uses them.
                Assert.DoesNotContain(bll.GetWebDetial(), o => o.SystemKey == "VALROLIO_ProjectKey");
                bll.SystemInfoInsert("VALROLIO_ProjectKey", "K1");
                var list = bll.GetWebDetial();
                // Changes the value on the returned object and passes the whole list back;
                // UpdateWebDetial must write it and report true.
                list.Single(o => o.SystemKey == "VALROLIO_ProjectKey").SystemValue = "K2";
                Assert.True(bll.UpdateWebDetial(list));
                Assert.Equal("K2", bll.GetWebDetial().Single(o => o.SystemKey == "VALROLIO_ProjectKey").SystemValue);
            }
        }

        [Fact]
        public void WaitingRecordsAreListedAndMarkedUploaded()
        {
            using (var bll = new BLL())
            {
                Assert.False(string.IsNullOrEmpty(bll.GetCorporationName()));
                // The count and the list are separate fields, so this checks that they agree for
                // the sample's waiting records.
                UploadDetial d = bll.CheckAutoUploadToWebData();
                Assert.True(d.RecordCount > 0);
                Assert.Equal(d.RecordCount, d.RecordList.Count);
                Assert.All(d.RecordList, r => Assert.False(string.IsNullOrEmpty(r.idcode)));
                Assert.All(d.RecordList, r => Assert.True(r.DataTime.Year > 2000));

                // A bulk copy that fails is reported and marks nothing; the next call still works.
                var bad = new DataTable();
                bad.Columns.Add("SearchCard", typeof(string));
                bad.Rows.Add("not a number");
                Assert.ThrowsAny<Exception>(() => bll.UpdateRecord_UploadStatus(bad));
                Assert.Equal(d.RecordCount, bll.CheckAutoUploadToWebData().RecordCount);

                var dt = new DataTable();
                dt.Columns.Add("SearchCard", typeof(long));
                // Marks exactly one record, so the count drops by one, for example from 3 to 2.
                // RecordList may be null when nothing is left, hence the fallback to an empty
                // list.
                dt.Rows.Add(d.RecordList[0].CardRecordID);
                bll.UpdateRecord_UploadStatus(dt);
                UploadDetial after = bll.CheckAutoUploadToWebData();
                Assert.Equal(d.RecordCount - 1, after.RecordCount);
                Assert.DoesNotContain(after.RecordList ?? new System.Collections.Generic.List<DBRecord>(), r => r.CardRecordID == d.RecordList[0].CardRecordID);
            }
        }

        [Fact]
        public void NoneWaitingGivesZeroAndNoList()
        {
            // With CardRecord empty nothing is waiting, and the result has a count of 0 and a null
            // list rather than an empty one, which is why the window's CheckRecords tests
            // RecordList for null.
            Exec("Delete from CardRecord");
            using (var bll = new BLL())
            {
                // CheckAutoUploadToWebData reads on the context's connection, which the first ClownFish
                // call opens; the window, too, asks for the corporation name first.
                bll.GetCorporationName();
                UploadDetial d = bll.CheckAutoUploadToWebData();
                Assert.Equal(0, d.RecordCount);
                Assert.Null(d.RecordList);
            }
        }

        [Fact]
        public void WindowShowsTheSampleAndMarksItsRecordsUploaded()
        {
            using (var f = new FrmAutoUpload())
            {
                // Show raises Load, which builds a BLL, reads the sample's company name and
                // project code, and lists its three waiting records. The click then marks them all
                // and reruns CheckRecords, which empties the list.
                f.Show();
                Assert.Contains("示例公司", f.lblCorName.Text);
                Assert.Equal("P0001", f.txtProjectCode.Text);
                Assert.Equal(3, f.lvRecord.Items.Count);
                f.butUploaded.PerformClick();
                Assert.Equal(0, f.lvRecord.Items.Count);
                // Close raises FormClosed, which disposes the form's BLL before the using block
                // disposes the form itself.
                f.Close();
            }
        }
    }
}
