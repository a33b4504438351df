/*
 * Holds the settings and results shared by the transfer types: the local file, a URL split into a
 * connect part and an upload part, credentials, query parameters, and the error text or server
 * reply left after a call. A caller sets these properties, may pass parameters through SetParams,
 * then calls Upload, which each subclass overrides to read the settings and write ErrorMessage or
 * ServerResponse back. Every string starts empty except ErrorMessage, which starts null.
 */
namespace Simple.Transfer
{
    public abstract class TransferBase
    {
        private string _LocalFilePath = string.Empty;
        public string LocalFilePath
        {
            get { return _LocalFilePath; }
            set { _LocalFilePath = value; }
        }

        #region Start

        /// <summary>
        /// TransferHTTP joins this to UploadURL by plain concatenation, so any slash between them
        /// must be in one of the two.
        /// </summary>
        private string _ConnectURL = string.Empty;
        public string ConnectURL
        {
            get { return _ConnectURL; }
            set { _ConnectURL = value; }
        }

        private string _UploadURL = string.Empty;
        public string UploadURL
        {
            get { return _UploadURL; }
            set { _UploadURL = value; }
        }

        private string _UserID = string.Empty;
        public string UserID
        {
            get { return _UserID; }
            set { _UserID = value; }
        }

        private string _Password = string.Empty;
        public string Password
        {
            get { return _Password; }
            set { _Password = value; }
        }

        /// <summary>
        /// Each entry is meant as name=value; TransferHTTP drops entries without '='.
        /// </summary>
        private string[] _Parameters = new string[0];
        public string[] Parameters
        {
            get { return _Parameters; }
            set { _Parameters = value; }
        }

        #endregion

        #region Options

        private bool _ShowProgress = false;
        public bool ShowProgress
        {
            get { return _ShowProgress; }
            set { _ShowProgress = value; }
        }

        private string _ErrorMessage;
        public string ErrorMessage
        {
            get { return _ErrorMessage; }
            set { _ErrorMessage = value; }
        }

        private string _ServerResponse = string.Empty;
        public string ServerResponse
        {
            get { return _ServerResponse; }
            set { _ServerResponse = value; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Set the parameter array
        /// </summary>
        public void SetParams(ref string[] Params)
        {
            // Keeps the caller's array itself, not a copy, so later edits to its elements show in
            // Parameters.
            Parameters = Params;
        }

        public bool Download()
        {
            bool retval = false;
            return retval;
        }

        public abstract bool Upload();

        #endregion

    }
}
