/*
 * Uploads the local file by HTTP POST and exposes the transfer to COM. Upload checks that the file
 * exists, builds the address from ConnectURL, UploadURL and the name=value Parameters, posts the
 * file, and keeps the UTF-8 decoded reply in ServerResponse; a missing file or a thrown exception
 * sets ErrorMessage and returns false. iTransfer has no Parameters property, so COM callers pass
 * the query through SetParams.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.IO;
using System.Runtime.InteropServices;

namespace Simple.Transfer
{
    /// <summary>
    /// With ClassInterfaceType.None only iTransfer is exposed to COM, and the ProgId lets
    /// late-bound clients create the object by name.
    /// </summary>
    [ComVisible(true)]
    [ProgId("SimpleTransfer")]
    [Guid("561CDFA4-A707-4EB9-8772-13E9254E98A6")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComDefaultInterface(typeof(iTransfer))]
    public class TransferHTTP : Simple.Transfer.TransferBase, iTransfer
    {
        public override bool Upload()
        {
            bool retval = false;
            Byte[] byReply;

            // Ensure a physical file can be found
            if (LocalFilePath.Length == 0 | !File.Exists(LocalFilePath))
            {
                ErrorMessage = "File not found.";
                return retval;
            }

            Uri adrUri = null;
            System.Net.WebClient webClient = null;


            // Generic system for unvarient URL submitting
            StringBuilder newURL = new StringBuilder();
            newURL.Append(ConnectURL + UploadURL);


            if (Parameters.Length != 0)
            {
                if (!newURL.ToString().Contains("?"))
                {
                    newURL.Append("?");
                }

                // Build up the parameter list
                foreach (string item in Parameters)
                {
                    // Entries that are empty or lack '=' are skipped; if none remain, the URL ends
                    // with a bare '?'.
                    if (!String.IsNullOrEmpty(item) && item.Contains('='))
                    {
                        if (!newURL.ToString().EndsWith("?"))
                        {
                            newURL.Append("&");
                        }
                        newURL.Append(item.Replace(" ", String.Empty));
                    }
                }
            }

            try
            {
                using (webClient = new WebClient())
                {
                    adrUri = new Uri(newURL.ToString());
                    if (!String.IsNullOrEmpty(UserID))
                    {
                        webClient.Credentials = new NetworkCredential(UserID, Password);
                    }
                    // WebClient sends the file as multipart/form-data and blocks until the reply
                    // arrives.
                    byReply = webClient.UploadFile(adrUri, "POST", LocalFilePath);

                    ServerResponse = Encoding.UTF8.GetString(byReply);

                    retval = true;
                }
            }
            catch (Exception ex)
            {
                // Bad URLs and network or server errors land here, so Upload returns false instead
                // of throwing.
                ErrorMessage = ex.Message;
            }

            return retval;
        }

        public void New()
        {
        }
    }

    [ComVisible(true)]
    [Guid("779B7E54-927C-4145-89FE-2415F7DF3D6A")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface iTransfer
    {
        void New();
        bool Upload();
        void SetParams(ref string[] Params);
        string LocalFilePath { get; set; }
        string ConnectURL { get; set; }
        string UploadURL { get; set; }
        string UserID { get; set; }
        string Password { get; set; }
        bool ShowProgress { get; set; }
        string ErrorMessage { get; set; }
        string ServerResponse { get; set; }
    }

}
