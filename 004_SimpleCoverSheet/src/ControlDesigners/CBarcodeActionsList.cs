/*
 * Supplies the smart-tag panel for a barcode control in the designer. Code and Text read directly
 * from the control but write through TypeDescriptor property descriptors, so the designer sees the
 * edit as a component change. GetSortedActionItems builds two category headers, property items for
 * Code and Text, and two method items that name DesignBarcode and BarcodeSettings by string. Items
 * are grouped under a header when their category text matches that header.
 */
using System.ComponentModel.Design;
using System.ComponentModel;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet.ControlDesigners
{
    //********************************************************************************************
    public class CBarcodeActionsList : DesignerActionList
    {
        //****************************************************************************************
        private CBarcodeDesigner m_dsgnBarcodeDesigner;
        /// <summary>
        /// This is assigned with an as cast, so it is null when the component is not a
        /// CBarcodeControl; Code and Text expect a barcode control.
        /// </summary>
        private CBarcodeControl m_ctrlBarcode;


        //****************************************************************************************
        public string Code
        {
            get
            {
                return m_ctrlBarcode.Value;
            }
            set
            {
                // PropertyDescriptor.SetValue raises the component-changing and component-changed
                // notifications through the site, which lets undo and serialization see the edit.
                // Assigning the property directly would skip those notifications.
                TypeDescriptor.GetProperties(m_ctrlBarcode)["Value"].SetValue(m_ctrlBarcode, value);
            }
        }


        //****************************************************************************************
        public string Text
        {
            get
            {
                return m_ctrlBarcode.Text;
            }
            set
            {
                TypeDescriptor.GetProperties(m_ctrlBarcode)["Text"].SetValue(m_ctrlBarcode, value);
            }
        }


        //****************************************************************************************
        public CBarcodeActionsList(CBarcodeDesigner designer)
            : base(designer.Component)
        {
            m_dsgnBarcodeDesigner = designer;
            m_ctrlBarcode = designer.Component as CBarcodeControl;
        }


        //****************************************************************************************
        public override DesignerActionItemCollection GetSortedActionItems()
        {
            // Headers come first. The property items below use Common_CategoryAppearance as their
            // category, so both appear under the Appearance header.
            DesignerActionItemCollection actCollection =
                new DesignerActionItemCollection
                        {
                            new DesignerActionHeaderItem(Localizer.Common_CategoryAppearance),
                            new DesignerActionHeaderItem(Localizer.Common_CategoryEditing),
                            new DesignerActionPropertyItem("Code", Localizer.PG_DisplayNameCode, Localizer.Common_CategoryAppearance, Localizer.PG_DescriptionCode),
                            new DesignerActionPropertyItem("Text", Localizer.PG_DisplayNameText, Localizer.Common_CategoryAppearance, Localizer.PG_DescriptionText)
                        };
            // Passing true as the last argument also offers the action as a designer verb, in
            // addition to showing it in the panel.
            DesignerActionMethodItem daDesignCoversheetLabel = new DesignerActionMethodItem(
                this,
                "DesignBarcode",
                Localizer.BarcodeDesigner_ActionsList_Edit,
                Localizer.Common_CategoryEditing,
                Localizer.BarcodeDesigner_ActionsList_DescriptionEdit,
                true);
            // The icon is only stored in the item's Properties dictionary under the key Icon,
            // where the code that renders the panel can read it.
            daDesignCoversheetLabel.Properties.Add("Icon", Properties.Resources.CBarcodeLabel);
            actCollection.Add(daDesignCoversheetLabel);
            // This second action also goes under the Editing header and is likewise offered as a
            // designer verb.
            actCollection.Add(new DesignerActionMethodItem(
                this,
                "BarcodeSettings",
                Localizer.BarcodeDesigner_ActionsList_Settings,
                Localizer.Common_CategoryEditing,
                Localizer.BarcodeDesigner_ActionsList_DescriptionSettings,
                true));
            return actCollection;
        }
    }
}
