/*
 * Supplies the smart-tag panel for a label control. Code and Text read from the control and write
 * through TypeDescriptor property descriptors, so the designer records each edit as a component
 * change. The panel lists an Appearance header holding only the Text property, and an Editing
 * header holding one method item, DesignCoversheetLabel, which carries an icon. Code has an
 * accessor here but is not listed among the items.
 */
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet.ControlDesigners
{
    //********************************************************************************************
    public class CCoversheetLabelActionsList : DesignerActionList
    {
        //****************************************************************************************
        private CCoversheetLabelDesigner m_dsgnCoversheetLabelDesigner;
        /// <summary>
        /// This is assigned with an as cast, so it is null when the component is not a
        /// CLabelControl; Code and Text expect a label control.
        /// </summary>
        private CLabelControl m_ctrlLabel;


        //****************************************************************************************
        public string Code
        {
            get
            {
                return m_ctrlLabel.Value;
            }
            set
            {
                // Setting the value through the descriptor raises the designer's change
                // notifications, which a direct property assignment would skip.
                TypeDescriptor.GetProperties(m_ctrlLabel)["Value"].SetValue(m_ctrlLabel, value);
            }
        }


        //****************************************************************************************
        public string Text
        {
            get
            {
                return m_ctrlLabel.Text;
            }
            set
            {
                TypeDescriptor.GetProperties(m_ctrlLabel)["Text"].SetValue(m_ctrlLabel, value);
            }
        }


        //****************************************************************************************
        public CCoversheetLabelActionsList(CCoversheetLabelDesigner designer)
            : base(designer.Component)
        {
            m_dsgnCoversheetLabelDesigner = designer;
            m_ctrlLabel = designer.Component as CLabelControl;
        }


        //****************************************************************************************
        public override DesignerActionItemCollection GetSortedActionItems()
        {
            // Only Text is offered as a property item, under the Appearance header. The Editing
            // header holds just the method item added below.
            DesignerActionItemCollection actCollection = 
                new DesignerActionItemCollection
                        {
                            new DesignerActionHeaderItem(Localizer.Common_CategoryAppearance),
                            new DesignerActionHeaderItem(Localizer.Common_CategoryEditing),
                            new DesignerActionPropertyItem("Text", Localizer.PG_DisplayNameText, Localizer.Common_CategoryAppearance, Localizer.PG_DescriptionText)
                        };
            // Passing true as the last argument also offers the edit action as a designer verb,
            // and the icon is stored in the item's Properties under the key Icon.
            DesignerActionMethodItem daDesignCoversheetLabel = new DesignerActionMethodItem(
                this,
                "DesignCoversheetLabel",
                Localizer.CoversheetLabelDesigner_ActionsList_Edit,
                Localizer.Common_CategoryEditing,
                Localizer.CoversheetLabelDesigner_ActionsList_DescriptionEdit,
                true);
            daDesignCoversheetLabel.Properties.Add("Icon", Properties.Resources.CCoversheetLabel);
            actCollection.Add(daDesignCoversheetLabel);
            return actCollection;
        }
    }
}
