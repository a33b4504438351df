/*
 * Provides design-time behaviour for a label control, following the same pattern as the barcode
 * designer. A new label runs the add-item wizard in Init mode and is removed from the designer
 * host unless the result is OK. A kept label, and a label that is loaded, get their smart-tag list
 * registered with the DesignerActionService. A loaded label whose DataSource is a name string gets
 * the matching CBindingSource from the data-source provider service. DesignCoversheetLabel reopens
 * the same wizard in Layout mode.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet.ControlDesigners
{
    //********************************************************************************************
    [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
    public class CCoversheetLabelDesigner : ControlDesigner
    {
        //****************************************************************************************
        private DesignerActionListCollection m_dacActions;
        /// <summary>
        /// The collection is built on first access and cached, and it holds a single
        /// CCoversheetLabelActionsList.
        /// </summary>
        public override DesignerActionListCollection ActionLists
        {
            get
            {
                if (this.m_dacActions == null)
                {
                    this.m_dacActions = new DesignerActionListCollection();
                    this.m_dacActions.Add(new CCoversheetLabelActionsList(this));
                }
                return this.m_dacActions;
            }
        }


        //****************************************************************************************
        public CCoversheetLabelDesigner()
            : base()
        {
        }


        //****************************************************************************************
        public override void InitializeNewComponent(IDictionary defaultValues)
        {
            // The base initialisation can overwrite Text, so the value is kept here and put back
            // after the call.
            string strText = this.Control.Text;
            try { base.InitializeNewComponent(defaultValues); } catch (NotImplementedException) { } // Mono's ControlDesigner has no body for it
            this.Control.Text = strText;
            if (this.ShowLabelWizard(ESCSWizardMode.Init) != DialogResult.OK)
            {
                IDesignerHost dsgnDesignerHost =
                    this.GetService(typeof(IDesignerHost)) as IDesignerHost;
                if (dsgnDesignerHost != null)
                {
                    dsgnDesignerHost.DestroyComponent(this.Component);
                    // Returning here keeps a removed label from being registered for a smart tag.
                    // Without a designer host, execution falls through and the list is registered
                    // anyway.
                    return;
                }
            }
            this.AddActionsListToService();
        }


        //****************************************************************************************
        public override void InitializeExistingComponent(IDictionary defaultValues)
        {
            CLabelControl ctrLabel = this.Component as CLabelControl;
            // Only a DataSource that still holds a string is resolved. Null entries are skipped,
            // the first source with an equal Name replaces it, and if none matches the string is
            // kept.
            if (ctrLabel != null && ctrLabel.DataSource != null && ctrLabel.DataSource is string)
            {
                SimpleCoversheet.Controls.CBindingSource[] iDataSources = (this.GetService(typeof(Designer.Services.IDataSourceProviderService)) as Designer.Services.IDataSourceProviderService).GetDataSourcesList();
                String sRowDataSource = (String)ctrLabel.DataSource;
                foreach (SimpleCoversheet.Controls.CBindingSource dataSource in iDataSources)
                {
                    if (dataSource == null) continue;
                    if (dataSource.Name == sRowDataSource)
                    {
                        ctrLabel.DataSource = dataSource;
                        break;
                    }
                }
            }
            this.AddActionsListToService();
            try { base.InitializeExistingComponent(defaultValues); } catch (NotImplementedException) { } // Mono's ControlDesigner has no body for it
        }


        //****************************************************************************************
        private void DesignCoversheetLabel(object sender, EventArgs e)
        {
            // The Layout result is ignored because ShowLabelWizard removes the control only in
            // Init mode.
            this.ShowLabelWizard(ESCSWizardMode.Layout);
        }


        //****************************************************************************************
        private void AddActionsListToService()
        {
            DesignerActionService dasService =
                this.GetService(typeof(DesignerActionService)) as DesignerActionService;
            if (dasService != null)
            {
                // Registers the action lists for this component, for new and loaded labels alike.
                dasService.Add(this.Component, this.ActionLists);
            }
        }


        //****************************************************************************************
        private void DeleteLabel(object sender, EventArgs e)
        {
            IDesignerHost dsgnDesignerHost =
                this.GetService(typeof(IDesignerHost)) as IDesignerHost;
            if (dsgnDesignerHost != null)
            {
                dsgnDesignerHost.DestroyComponent(this.Control);
            }
        }


        //****************************************************************************************
        public DialogResult ShowLabelWizard(ESCSWizardMode mode)
        {
            // Cancel is the default result, so a control that is not a CLabelControl, or a missing
            // host, makes InitializeNewComponent treat the wizard as cancelled.
            DialogResult ret = DialogResult.Cancel;
            CLabelControl ctrLabel = this.Control as CLabelControl;
            if (ctrLabel != null)
            {
                IDesignerHost dsgnDesignerHost =
                    this.GetService(typeof(IDesignerHost)) as IDesignerHost;
                if (dsgnDesignerHost != null)
                {
                    frmAddItemWizard frmAddLabel = 
                        new frmAddItemWizard(dsgnDesignerHost, ctrLabel, mode);
                    // No owner is passed here, unlike the barcode wizard, so Windows Forms uses
                    // the currently active window as the owner.
                    ret = frmAddLabel.ShowDialog();
                    // Only Init mode removes the label when the result is not OK. Cancelling a
                    // Layout edit keeps the label.
                    if (ret != DialogResult.OK && mode == ESCSWizardMode.Init)
                    {
                        dsgnDesignerHost.DestroyComponent(ctrLabel);
                    }
                }
            }
            return ret;
        }
    }
}
