/*
 * Reports the end of a designer transaction to its host. Both commit and cancel raise the host's
 * closing notification and then its closed notification, passing true for a commit and false for a
 * cancel. The second constructor passes the description text on to the DesignerTransaction base.
 */
using System.ComponentModel.Design;

namespace SimpleCoverSheet.Designer
{
    //*************************************************************************************
    public class CDefaultDesignerTransaction : DesignerTransaction
    {
        //****************************************************************************************
        private CDefaultDesignerHost m_Host;


        //****************************************************************************************
        public CDefaultDesignerTransaction(CDefaultDesignerHost host)
        {
            m_Host = host;
        }


        //****************************************************************************************
        public CDefaultDesignerTransaction(CDefaultDesignerHost host, string desc)
            : base(desc)
        {
            m_Host = host;
        }


        //****************************************************************************************
        protected override void OnCancel()
        {
            // Closing is raised before closed, so listeners see the two stages in that order, and
            // false marks the transaction as cancelled.
            m_Host.FireTransactionClosing(false);
            m_Host.FireTransactionClosed(false);
        }


        //****************************************************************************************
        protected override void OnCommit()
        {
            // For a commit, the same closing-then-closed sequence runs with true, which tells
            // listeners the changes were kept.
            m_Host.FireTransactionClosing(true);
            m_Host.FireTransactionClosed(true);
        }
    }
}
