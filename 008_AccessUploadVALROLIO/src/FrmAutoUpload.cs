using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using AccessUpload_VALROLIO.Model;

namespace AccessUpload_VALROLIO
{
    /// <summary>
    /// The uploader's window: the corporation name, the VALROLIO project code and key, and the
    /// records waiting for upload, which can be marked uploaded.
    /// </summary>
    public partial class FrmAutoUpload : Form
    {
        public const string ProjectCodeKey = "VALROLIO_ProjectCode";
        public const string ProjectKeyKey = "VALROLIO_ProjectKey";

        // One BLL for the window's life: its connection stays open, as the #table and the
        // procedure reader of BLL need.
        private BLL mBLL;
        private UploadDetial mUpload;

        public FrmAutoUpload()
        {
            InitializeComponent();
        }

        private void FrmAutoUpload_Load(object sender, EventArgs e)
        {
            mBLL = new BLL();
            lblCorName.Text = "公司名称：" + mBLL.GetCorporationName();
            foreach (SystemInfo o in mBLL.GetWebDetial())
            {
                if (o.SystemKey == ProjectCodeKey) txtProjectCode.Text = o.SystemValue;
                if (o.SystemKey == ProjectKeyKey) txtProjectKey.Text = o.SystemValue;
            }
            CheckRecords();
        }

        private void FrmAutoUpload_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (mBLL != null) mBLL.Dispose();
            mBLL = null;
        }

        /// <summary>Existing keys are updated, a key with no row is inserted.</summary>
        private void butSave_Click(object sender, EventArgs e)
        {
            var values = new Dictionary<string, string> { { ProjectCodeKey, txtProjectCode.Text.Trim() }, { ProjectKeyKey, txtProjectKey.Text.Trim() } };
            var update = new List<SystemInfo>();
            foreach (SystemInfo o in mBLL.GetWebDetial())
            {
                if (!values.ContainsKey(o.SystemKey)) continue;
                o.SystemValue = values[o.SystemKey];
                update.Add(o);
                values.Remove(o.SystemKey);
            }
            mBLL.UpdateWebDetial(update);
            foreach (var kv in values)
                mBLL.SystemInfoInsert(kv.Key, kv.Value);
            MessageBox.Show("保存成功", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private void butCheck_Click(object sender, EventArgs e)
        {
            CheckRecords();
        }

        /// <summary>Marks the listed records uploaded through #SearchCardTable, then checks again.</summary>
        private void butUploaded_Click(object sender, EventArgs e)
        {
            if (mUpload == null || mUpload.RecordList == null) return;
            var dt = new DataTable();
            dt.Columns.Add("SearchCard", typeof(long));
            foreach (DBRecord r in mUpload.RecordList)
                dt.Rows.Add(r.CardRecordID);
            mBLL.UpdateRecord_UploadStatus(dt);
            CheckRecords();
        }

        private void CheckRecords()
        {
            mUpload = mBLL.CheckAutoUploadToWebData();
            lblRecordCount.Text = "待上传记录：" + mUpload.RecordCount;
            lvRecord.Items.Clear();
            if (mUpload.RecordList == null) return;
            foreach (DBRecord r in mUpload.RecordList)
                lvRecord.Items.Add(new ListViewItem(new[] { r.DataTime.ToString("yyyy-MM-dd HH:mm:ss"), r.CardRecordID.ToString(), r.idcode }));
        }
    }
}
