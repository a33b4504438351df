/*
 * Holds a single FillOrder value in a static field shared by the whole process. It starts at the
 * enum's default value, and nothing checks or persists it.
 */
namespace SimpleCoverSheet.Configuration
{
    //********************************************************************************************
    public static class CFillOrder
    {
        //****************************************************************************************
        private static FillOrder m_eFillOrder;
        public static FillOrder FillOrder
        {
            get
            {
                return m_eFillOrder;
            }
            set
            {
                m_eFillOrder = value;
            }
        }
    }
}
