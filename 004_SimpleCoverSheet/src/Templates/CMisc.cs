/*
 * Holds a flag that its constructor sets to true.
 */
namespace SimpleCoverSheet.Templates
{
    public class CMisc
    {
        public bool isInitialized;

        public CMisc()
        {
            this.isInitialized = true;
            
        }

    }

}
