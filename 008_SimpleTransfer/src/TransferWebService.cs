/*
 * Provides a web-service transfer type whose Upload simply returns true.
 */
namespace Simple.Transfer
{
    public class TransferWebService : TransferBase
    {
        public TransferWebService()
        { }

        public override bool Upload()
        {
            return true;
        }
    }
}
