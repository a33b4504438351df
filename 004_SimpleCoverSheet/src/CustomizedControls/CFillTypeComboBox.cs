using System.ComponentModel;
using System.Windows.Forms;

namespace SimpleCoverSheet.CustomizedControls
{
    /// <summary>
    /// The list box of a user-selected field in user mode: with scsDropDownList the user can
    /// only pick from the list, with scsComboBox a value can also be typed.
    /// </summary>
    [ToolboxItem(false)]
    public class CFillTypeComboBox : ComboBox
    {
        private ESCSFillType m_eFillType;

        public CFillTypeComboBox()
        {
            DropDownStyle = ComboBoxStyle.DropDown;
        }

        public ESCSFillType FillType
        {
            get { return m_eFillType; }
            set
            {
                m_eFillType = value;
                DropDownStyle = value == ESCSFillType.scsDropDownList ? ComboBoxStyle.DropDownList : ComboBoxStyle.DropDown;
            }
        }
    }
}
