/*
 * Static holders for the current work mode and a binding snapshot table, shared by all code in the
 * process.
 */
using System.Data;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet
{
    public static class SharedProps
    {
        private static WorkMode wmMode;
        private static DataTable bindingSnapShot;

        public static WorkMode WorkMode
        {
            get
            {
                return wmMode;
            }
            set
            {
                wmMode = value;
            }
        }

        public static DataTable BindingSnapShot
        {
            get
            {
                // Lazily creates an empty table, so the getter never returns null; assigning null
                // just makes the next read create a fresh one.
                if (bindingSnapShot == null)
                {
                    bindingSnapShot = new DataTable();
                }

                return bindingSnapShot;
            }

            set
            {
                bindingSnapShot = value;
            }
        }
    }
}
