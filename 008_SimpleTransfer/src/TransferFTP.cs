/*
 * Provides an FTP transfer type whose Upload simply returns true.
 */
namespace Simple.Transfer
{
    public class TransferFTP : TransferBase
    {
        public TransferFTP()
        { }

        public override bool Upload()
        {
            return true;
        }
    }
}
