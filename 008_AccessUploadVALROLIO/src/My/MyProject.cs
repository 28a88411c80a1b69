/*
 * Creates its singletons lazily: one MyApplication for the whole program, and one FrmAutoUpload
 * that is rebuilt once the previous form has been disposed.
 */
namespace AccessUpload_VALROLIO.My
{
    /// <summary>What the VB compiler makes for My: the application and the forms' default instances.</summary>
    internal static class MyProject
    {
        private static MyApplication mApplication;

        internal static MyApplication Application
        {
            get
            {
                if (mApplication == null)
                    mApplication = new MyApplication();
                return mApplication;
            }
        }

        internal static class Forms
        {
            private static global::AccessUpload_VALROLIO.FrmAutoUpload mFrmAutoUpload;

            internal static global::AccessUpload_VALROLIO.FrmAutoUpload FrmAutoUpload
            {
                get
                {
                    // A closed form is disposed, so the IsDisposed check makes the next call
                    // return a new window; until then every caller gets the same instance, with
                    // its state.
                    if (mFrmAutoUpload == null || mFrmAutoUpload.IsDisposed)
                        mFrmAutoUpload = new global::AccessUpload_VALROLIO.FrmAutoUpload();
                    return mFrmAutoUpload;
                }
            }
        }
    }
}
