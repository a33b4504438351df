/*
 * Provides design-time behaviour for a barcode control on the cover-sheet surface. When a new
 * barcode is dropped, InitializeNewComponent runs the add-item wizard in Init mode and removes the
 * component if the wizard does not return OK. A kept barcode, and a barcode that is loaded, get
 * their smart-tag list registered with the DesignerActionService. For a loaded barcode, a data
 * source stored as a name string is replaced by the CBindingSource with that name, taken from the
 * data-source provider service. BarcodeSettings opens a third-party configuration form on the
 * inner barcode, forwards that form's property-change events to the control while it is open, and
 * tells the control afterwards if the symbology changed.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet.ControlDesigners
{
    //********************************************************************************************
    [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
    public class CBarcodeDesigner : ControlDesigner
    {
        //****************************************************************************************
        private DesignerActionListCollection m_dacActions;
        /// <summary>
        /// The collection is built on first access and cached, so every call returns the same
        /// collection holding a single CBarcodeActionsList.
        /// </summary>
        public override DesignerActionListCollection ActionLists
        {
            get
            {
                if (this.m_dacActions == null)
                {
                    this.m_dacActions = new DesignerActionListCollection();
                    this.m_dacActions.Add(new CBarcodeActionsList(this));
                }
                return this.m_dacActions;
            }
        }


        //****************************************************************************************
        public CBarcodeDesigner()
            : base()
        {
        }


        //****************************************************************************************
        public override void InitializeNewComponent(IDictionary defaultValues)
        {
            // The base initialisation can overwrite Text, so the control's current value is kept
            // here and restored after the call.
            string strText = this.Control.Text;
            try { base.InitializeNewComponent(defaultValues); } catch (NotImplementedException) { } // Mono's ControlDesigner has no body for it
            this.Control.Text = strText;
            bool bWizardDestroys = this.Control is CBarcodeControl;
            if (this.ShowBarcodeWizard(ESCSWizardMode.Init) != DialogResult.OK)
            {
                // ShowBarcodeWizard has already destroyed a barcode control in Init mode when the
                // result is not OK, so this branch only destroys a component the wizard did not.
                IDesignerHost dsgnDesignerHost =
                    this.GetService(typeof(IDesignerHost)) as IDesignerHost;
                if (dsgnDesignerHost != null)
                {
                    if (!bWizardDestroys)
                    {
                        dsgnDesignerHost.DestroyComponent(this.Component);
                    }
                    // Returning here skips AddActionsListToService, so a removed component never
                    // gets a smart tag. Without a designer host, execution falls through and the
                    // list is registered even after a cancelled wizard.
                    return;
                }
            }
            this.AddActionsListToService();
        }


        //****************************************************************************************
        public override void InitializeExistingComponent(IDictionary defaultValues)
        {
            CBarcodeControl ctrBarcode = this.Component as CBarcodeControl;
            // Only a DataSource that still holds a string is resolved. Null entries in the list
            // are skipped, the first source whose Name equals the string replaces it, and if none
            // matches the string stays as it is.
            if (ctrBarcode != null && ctrBarcode.DataSource != null && ctrBarcode.DataSource is string)
            {
                SimpleCoversheet.Controls.CBindingSource[] iDataSources = (this.GetService(typeof(Designer.Services.IDataSourceProviderService)) as Designer.Services.IDataSourceProviderService).GetDataSourcesList();
                String sRowDataSource = (String)ctrBarcode.DataSource;
                foreach (SimpleCoversheet.Controls.CBindingSource dataSource in iDataSources)
                {
                    if (dataSource == null) continue;
                    if (dataSource.Name == sRowDataSource)
                    {
                        ctrBarcode.DataSource = dataSource;
                        break;
                    }
                }
            }
            // This runs for loaded components as well as new ones, so both get the same smart-tag
            // panel.
            this.AddActionsListToService();
            try { base.InitializeExistingComponent(defaultValues); } catch (NotImplementedException) { } // Mono's ControlDesigner has no body for it
        }


        //****************************************************************************************
        private void AddActionsListToService()
        {
            DesignerActionService dasService =
                this.GetService(typeof(DesignerActionService)) as DesignerActionService;
            if (dasService != null)
            {
                // Registers this component's action lists so the designer shows the smart-tag
                // panel for it.
                dasService.Add(this.Component, this.ActionLists);
            }
        }


        //****************************************************************************************
        private void DeleteBarcode(object sender, EventArgs e)
        {
            IDesignerHost dsgnDesignerHost =
                this.GetService(typeof(IDesignerHost)) as IDesignerHost;
            if (dsgnDesignerHost != null)
            {
                dsgnDesignerHost.DestroyComponent(this.Control);
            }
        }


        //****************************************************************************************
        private void DesignBarcode(object sender, EventArgs e)
        {
            // Layout mode edits an existing barcode. The result is ignored because
            // ShowBarcodeWizard removes the control only in Init mode.
            this.ShowBarcodeWizard(ESCSWizardMode.Layout);
        }


        //****************************************************************************************
        private void BarcodeSettings(object sender, EventArgs e)
        {
            CBarcodeControl ctrBarcode = this.Control as CBarcodeControl;
            if (ctrBarcode != null)
            {
                // Millimetres are used unless the root component is a CCoversheet, in which case
                // its MeasureUnits are passed to the form.
                GraphicsUnit eCurrentUnit = GraphicsUnit.Millimeter;
                IDesignerHost dsgnDesignerHost =
                    this.GetService(typeof(IDesignerHost)) as IDesignerHost;
                if (dsgnDesignerHost != null)
                {
                    CCoversheet ctrCoversheet =
                        dsgnDesignerHost.RootComponent as CCoversheet;
                    if (ctrCoversheet != null)
                    {
                        eCurrentUnit = ctrCoversheet.MeasureUnits;
                    }
                }

                // Remember barcode symbology to detect a change
                Neodynamic.WinControls.BarcodeProfessional.Symbology eSymbology =
                    ctrBarcode.BarcodeControl.Symbology;

                // Show 3rd Party Wizard
                BarcodeConfigurator.frmConfigurationForm frmBarcode =
                    new BarcodeConfigurator.frmConfigurationForm(eCurrentUnit, ctrBarcode.BarcodeControl);
                INotifyPropertyChanged ipcBarcode = frmBarcode;
                if (ipcBarcode != null)
                {
                    // While the dialog is open, each property change the form reports reaches the
                    // control through BarcodePropertyChanged. The handler is removed after the
                    // dialog closes.
                    ipcBarcode.PropertyChanged += new PropertyChangedEventHandler(this.BarcodePropertyChanged);
                }
                frmBarcode.ShowDialog();

                // The symbology is compared with the value saved before the dialog.
                // BarcodeSymbologyChanged is called once, with a null sender, only if the two
                // differ.
                if (eSymbology != ctrBarcode.BarcodeControl.Symbology)
                {
                    ctrBarcode.BarcodeSymbologyChanged(null, EventArgs.Empty);
                }
                if (ipcBarcode != null)
                {
                    ipcBarcode.PropertyChanged -= new PropertyChangedEventHandler(this.BarcodePropertyChanged);
                }
            }
        }


        //****************************************************************************************
        private DialogResult ShowBarcodeWizard(ESCSWizardMode mode)
        {
            // Cancel is the default result, so when the control is not a CBarcodeControl or no
            // designer host exists, no dialog is shown and callers see Cancel.
            DialogResult eReturn = DialogResult.Cancel;
            CBarcodeControl ctrBarcode = this.Control as CBarcodeControl;
            if (ctrBarcode != null)
            {
                IDesignerHost dsgnDesignerHost =
                    this.GetService(typeof(IDesignerHost)) as IDesignerHost;
                if (dsgnDesignerHost != null)
                {
                    Form frmOwner = null;
                    CCoversheet ctrCoversheet = dsgnDesignerHost.RootComponent as CCoversheet;
                    if (ctrCoversheet != null)
                    {
                        // The wizard is owned by the form that contains the root cover sheet, and
                        // that owner stays null when the root is not a CCoversheet.
                        frmOwner = ctrCoversheet.FindForm();
                    }

                    frmAddItemWizard frmAddBarcode =
                        new frmAddItemWizard(dsgnDesignerHost, (CCoversheetFieldControl)ctrBarcode, mode);
                    eReturn = frmAddBarcode.ShowDialog(frmOwner);
                    // Only Init mode removes the control on a result other than OK. A cancelled
                    // Layout edit leaves the existing barcode in place.
                    if (eReturn != DialogResult.OK && mode == ESCSWizardMode.Init)
                    {
                        dsgnDesignerHost.DestroyComponent(ctrBarcode);
                    }
                }
            }
            return eReturn;
        }


        //****************************************************************************************
        private void DrawBorder(Graphics graphics)
        {
            Color clrLineColor;
            Rectangle clientRect = this.Control.ClientRectangle;
            //Determine the backcolor, so we can pick a good colored rectangle.
            if (this.Control.BackColor.GetBrightness() < 0.5)
            {
                clrLineColor = ControlPaint.Light(this.Control.BackColor);
            }
            else
            {
                clrLineColor = ControlPaint.Dark(this.Control.BackColor);
            }
            //Draw the rectangle.
            Pen borderPen = new Pen(clrLineColor);
            borderPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
            // DrawRectangle covers Width plus one pixels, so a 100-pixel-wide control would draw
            // from 0 to 100. Shrinking the rectangle by one draws from 0 to 99 and keeps the right
            // and bottom edges inside the client area.
            clientRect.Width--;
            clientRect.Height--;
            graphics.DrawRectangle(borderPen, clientRect);
            borderPen.Dispose();
        }


        //****************************************************************************************
        private void BarcodePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            CBarcodeControl ctrBarcode = this.Component as CBarcodeControl;
            if (ctrBarcode != null)
            {
                // The change the configuration form reported is raised again on the control
                // itself, with the same event arguments.
                ctrBarcode.FirePropertyChanged(e);
            }
        }
    }
}
