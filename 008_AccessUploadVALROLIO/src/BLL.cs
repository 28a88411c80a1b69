/*
 * Gives the upload tool its SQL Server access through one ClownFish DbContext, which the
 * constructor opens and Dispose releases. It reads the admin user, the database version, the
 * company name, and the VALROLIO project code and key kept in SystemInfo. Uploading takes two
 * calls on the same connection: CheckAutoUploadToWebData gets pending records from a stored
 * procedure, and UpdateRecord_UploadStatus bulk copies the IDs into a session temp table that a
 * second procedure reads.
 */
using System;
using System.Collections.Generic;
using ClownFish;
using AccessUpload_VALROLIO.Model;
using AccessUpload_VALROLIO.Model.HttpAPIModel;
using System.Data;
using Microsoft.VisualBasic;
using DataTool;

namespace AccessUpload_VALROLIO
{
    public class BLL : IDisposable
    {
        ClownFish.DbContext mDB;

        public static string RecordImagePath = @"RecordImage\";

        //login 
        public UserDetial GetAdminUserDetial()
        {
            // Indexing [0] throws when no user with ID 1 exists.
            return DbHelper.FillList<UserDetial>("select UserID,UserName,UserPassword from UserList where UserID = ".AsCPQuery() + 1.AsQueryParameter(), this.mDB)[0];
        }

        public Int64 GetCard3500Ver()
        {
            Int64 iVer;
            // Casting to binary(200) lets the value be read as bytes; the slice taken by Copy(1,
            // 5) becomes text and then an integer.
            iVer = DbHelper.ExecuteScalar<byte[]>("Select CAST([SystemValue] as binary(200)) from SystemInfo Where SystemKey =".AsCPQuery() + ("DataBaseVer").AsQueryParameter(), mDB).Copy(1, 5).GetString().ToInt32();
            return iVer;
        }
        public List<SystemInfo> GetWebDetial()
        {
            return DbHelper.FillList<SystemInfo>("Select * from SystemInfo Where SystemKey In ('VALROLIO_ProjectCode','VALROLIO_ProjectKey')".AsCPQuery(), mDB);
        }

        public bool UpdateWebDetial(List<SystemInfo> sysList)
        {
            // Rows are matched by SystemKey alone, so a key absent from the table updates nothing
            // and raises no error; SystemInfoInsert adds new keys.
            foreach (SystemInfo SysInfo in sysList)
            {
                DbHelper.ExecuteNonQuery("Update SystemInfo set SystemValue =".AsCPQuery() + SysInfo.SystemValue.AsQueryParameter() + " Where SystemKey=" + (SysInfo.SystemKey).AsQueryParameter(), mDB);
            }
            return true;
        }

        public bool SystemInfoInsert(string sKey, string sValue)
        {
            DbHelper.ExecuteNonQuery("Insert into SystemInfo (SystemKey,SystemValue) Values (".AsCPQuery() + sKey.AsQueryParameter() + "," + sValue.AsQueryParameter() + ")", mDB);
            return true;
        }
        /// <summary>
        /// 读取公司名称
        /// </summary>
        /// <returns></returns>
        public string GetCorporationName()
        {
            string sCorName;
            // Takes the first column of the first row and trims its padding.
            sCorName = DbHelper.ExecuteScalar<string>("Select CorName from Corporation ".AsCPQuery(), mDB).Trim();
            return sCorName;
        }

        public UploadDetial CheckAutoUploadToWebData()
        {
            var cmd = new System.Data.SqlClient.SqlCommand();
            cmd.Connection = (System.Data.SqlClient.SqlConnection)mDB.Connection;
            // The procedure returns two result sets: first a single row with the pending count,
            // then the records.
            cmd.CommandText = "pr_CheckAutoUpload_VALROLIO";
            cmd.CommandType = CommandType.StoredProcedure;
            System.Data.SqlClient.SqlDataReader dr = cmd.ExecuteReader();
            UploadDetial retObj = new UploadDetial();

            dr.Read();
            retObj.RecordCount = dr.GetInt32(0);
            dr.NextResult();
            retObj.RecordList = GetRecordListOnDataReader(dr, retObj.RecordCount);

            // The count is replaced by the number of rows actually read, so a reported 3 with 2
            // rows returned gives 2, and no list gives 0.
            if (retObj.RecordList != null)
                retObj.RecordCount = retObj.RecordList.Count;
            else
                retObj.RecordCount = 0;

            dr.Close();
            cmd.Dispose();
            return retObj;
        }

        List<DBRecord> GetRecordListOnDataReader(IDataReader dr, int iCount)
        {
            // A zero count returns null without reading, so callers must check for null rather
            // than an empty list; otherwise the count only sets capacity.
            if (iCount == 0)
            {
                return null;
            }
            else
            {
                List<DBRecord> oList = new List<DBRecord>(iCount);
                while (dr.Read())
                {
                    DBRecord oRecord = new DBRecord();
                    // Column 0 is an OLE Automation date, a day count whose fraction is the time
                    // of day, so .5 is noon.
                    oRecord.DataTime = DateTime.FromOADate(dr.GetDouble(0));
                    oRecord.CardRecordID = dr.GetInt64(1);
                    oRecord.idcode = dr.GetString(2).Trim();
                    oList.Add(oRecord);
                }
                return oList;
            }
        }

        public void UpdateRecord_UploadStatus(DataTable oDT)
        {
            // "where 1=0" creates an empty table shaped like SearchCard. A temp table exists only
            // in this connection's session, so the bulk copy and the procedure must run on the
            // same mDB connection.
            DbHelper.ExecuteNonQuery("Select SearchCard into #SearchCardTable from SearchCardTable where 1=0 ".AsCPQuery(), mDB);
            // SqlBulkCopy maps columns by position by default, so the first column of oDT must
            // hold the SearchCard values.
            bulkCopy("#SearchCardTable", oDT);
            DbHelper.ExecuteNonQuery("pr_CheckAutoUpload_VALROLIO_UpdateCardRecordStatus", null, mDB, CommandKind.SqlTextNoParams);
        }

        void bulkCopy(string sTableName, DataTable dt)
        {
            try
            {
                var cmd = new System.Data.SqlClient.SqlBulkCopy((System.Data.SqlClient.SqlConnection)mDB.Connection);
                cmd.DestinationTableName = "dbo." + sTableName;
                cmd.WriteToServer(dt);
                cmd.Close();
            }
            catch (Exception)
            {
                // Any bulk copy failure is passed on to the caller, so the status update that
                // follows does not run. The table is dropped first, as that update would have
                // done, so that the next call can make it again.
                DbHelper.ExecuteNonQuery(("Drop table " + sTableName).AsCPQuery(), mDB);
                throw;
            }
        }


        #region "IDisposable Support"
        // 要检测冗余调用
        private bool disposedValue;

        // IDisposable
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposedValue)
            {
                if (disposing)
                {
                    if (this.mDB != null)
                        this.mDB.Dispose();

                    this.mDB = null;
                }
            }
            // Set on every call, so a second Dispose does nothing.
            this.disposedValue = true;
        }

        // This code added by Visual Basic to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code.  Put cleanup code in Dispose(bool disposing) above.
            this.Dispose(true);
        }

        public BLL()
        {
            this.mDB = SqlServer.GetClientDB();
        }
        #endregion

    }
}
