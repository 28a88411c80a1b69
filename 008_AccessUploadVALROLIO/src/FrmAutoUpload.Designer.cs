namespace AccessUpload_VALROLIO
{
    partial class FrmAutoUpload
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.lblCorName = new System.Windows.Forms.Label();
            this.lblProjectCode = new System.Windows.Forms.Label();
            this.txtProjectCode = new System.Windows.Forms.TextBox();
            this.lblProjectKey = new System.Windows.Forms.Label();
            this.txtProjectKey = new System.Windows.Forms.TextBox();
            this.butSave = new System.Windows.Forms.Button();
            this.lblRecordCount = new System.Windows.Forms.Label();
            this.lvRecord = new System.Windows.Forms.ListView();
            this.colDataTime = new System.Windows.Forms.ColumnHeader();
            this.colCardRecordID = new System.Windows.Forms.ColumnHeader();
            this.colIdcode = new System.Windows.Forms.ColumnHeader();
            this.butCheck = new System.Windows.Forms.Button();
            this.butUploaded = new System.Windows.Forms.Button();
            this.SuspendLayout();
            //
            // lblCorName
            //
            this.lblCorName.AutoSize = true;
            this.lblCorName.Location = new System.Drawing.Point(12, 12);
            this.lblCorName.Name = "lblCorName";
            this.lblCorName.Size = new System.Drawing.Size(60, 12);
            this.lblCorName.Text = "公司名称：";
            //
            // lblProjectCode
            //
            this.lblProjectCode.AutoSize = true;
            this.lblProjectCode.Location = new System.Drawing.Point(12, 42);
            this.lblProjectCode.Name = "lblProjectCode";
            this.lblProjectCode.Size = new System.Drawing.Size(60, 12);
            this.lblProjectCode.Text = "项目编号：";
            //
            // txtProjectCode
            //
            this.txtProjectCode.Location = new System.Drawing.Point(90, 39);
            this.txtProjectCode.Name = "txtProjectCode";
            this.txtProjectCode.Size = new System.Drawing.Size(200, 21);
            //
            // lblProjectKey
            //
            this.lblProjectKey.AutoSize = true;
            this.lblProjectKey.Location = new System.Drawing.Point(12, 72);
            this.lblProjectKey.Name = "lblProjectKey";
            this.lblProjectKey.Size = new System.Drawing.Size(60, 12);
            this.lblProjectKey.Text = "项目密钥：";
            //
            // txtProjectKey
            //
            this.txtProjectKey.Location = new System.Drawing.Point(90, 69);
            this.txtProjectKey.Name = "txtProjectKey";
            this.txtProjectKey.Size = new System.Drawing.Size(200, 21);
            //
            // butSave
            //
            this.butSave.Location = new System.Drawing.Point(310, 67);
            this.butSave.Name = "butSave";
            this.butSave.Size = new System.Drawing.Size(100, 25);
            this.butSave.Text = "保存";
            this.butSave.Click += new System.EventHandler(this.butSave_Click);
            //
            // lblRecordCount
            //
            this.lblRecordCount.AutoSize = true;
            this.lblRecordCount.Location = new System.Drawing.Point(12, 106);
            this.lblRecordCount.Name = "lblRecordCount";
            this.lblRecordCount.Size = new System.Drawing.Size(90, 12);
            this.lblRecordCount.Text = "待上传记录：0";
            //
            // lvRecord
            //
            this.lvRecord.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { this.colDataTime, this.colCardRecordID, this.colIdcode });
            this.lvRecord.FullRowSelect = true;
            this.lvRecord.Location = new System.Drawing.Point(12, 126);
            this.lvRecord.Name = "lvRecord";
            this.lvRecord.Size = new System.Drawing.Size(520, 250);
            this.lvRecord.View = System.Windows.Forms.View.Details;
            this.colDataTime.Text = "时间";
            this.colDataTime.Width = 160;
            this.colCardRecordID.Text = "记录号";
            this.colCardRecordID.Width = 100;
            this.colIdcode.Text = "身份证号";
            this.colIdcode.Width = 200;
            //
            // butCheck
            //
            this.butCheck.Location = new System.Drawing.Point(12, 386);
            this.butCheck.Name = "butCheck";
            this.butCheck.Size = new System.Drawing.Size(120, 25);
            this.butCheck.Text = "检查待上传记录";
            this.butCheck.Click += new System.EventHandler(this.butCheck_Click);
            //
            // butUploaded
            //
            this.butUploaded.Location = new System.Drawing.Point(142, 386);
            this.butUploaded.Name = "butUploaded";
            this.butUploaded.Size = new System.Drawing.Size(120, 25);
            this.butUploaded.Text = "标记为已上传";
            this.butUploaded.Click += new System.EventHandler(this.butUploaded_Click);
            //
            // FrmAutoUpload
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(544, 421);
            this.Controls.Add(this.lblCorName);
            this.Controls.Add(this.lblProjectCode);
            this.Controls.Add(this.txtProjectCode);
            this.Controls.Add(this.lblProjectKey);
            this.Controls.Add(this.txtProjectKey);
            this.Controls.Add(this.butSave);
            this.Controls.Add(this.lblRecordCount);
            this.Controls.Add(this.lvRecord);
            this.Controls.Add(this.butCheck);
            this.Controls.Add(this.butUploaded);
            this.Name = "FrmAutoUpload";
            this.Text = "自动上传";
            this.Load += new System.EventHandler(this.FrmAutoUpload_Load);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FrmAutoUpload_FormClosed);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        internal System.Windows.Forms.Label lblCorName;
        internal System.Windows.Forms.Label lblProjectCode;
        internal System.Windows.Forms.TextBox txtProjectCode;
        internal System.Windows.Forms.Label lblProjectKey;
        internal System.Windows.Forms.TextBox txtProjectKey;
        internal System.Windows.Forms.Button butSave;
        internal System.Windows.Forms.Label lblRecordCount;
        internal System.Windows.Forms.ListView lvRecord;
        internal System.Windows.Forms.ColumnHeader colDataTime;
        internal System.Windows.Forms.ColumnHeader colCardRecordID;
        internal System.Windows.Forms.ColumnHeader colIdcode;
        internal System.Windows.Forms.Button butCheck;
        internal System.Windows.Forms.Button butUploaded;
    }
}
