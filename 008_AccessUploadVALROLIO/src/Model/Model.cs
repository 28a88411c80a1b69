using System;
using System.Collections.Generic;

namespace AccessUpload_VALROLIO.Model
{
    /// <summary>A login user record.</summary>
    public class UserDetial
    {
        public int UserID;
        public string UserName;
        public string UserPassword;
    }

    /// <summary>Both setters call Trim, so the assigned value must not be null.</summary>
    public class SystemInfo
    {
        private string mSystemKey;
        private string mSystemValue;
        public string SystemKey { get { return mSystemKey; } set { mSystemKey = value.Trim(); } }
        public string SystemValue { get { return mSystemValue; } set { mSystemValue = value.Trim(); } }
    }

    /// <summary>One card swipe waiting for upload.</summary>
    public class DBRecord
    {
        public DateTime DataTime;
        public Int64 CardRecordID;
        public string idcode;
    }

    /// <summary>The count is a plain field, not computed from the list.</summary>
    public class UploadDetial
    {
        public int RecordCount;
        public List<DBRecord> RecordList;
    }
}

// BLL imports it; no type of it is named anywhere.
namespace AccessUpload_VALROLIO.Model.HttpAPIModel
{
}
