using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;

using SimpleCoverSheet.Localization;

using SimpleCoverSheet.Templates;

using SimpleCoversheet.Controls;

namespace SimpleCoverSheet
{
	/// <summary>
	/// Dialog that runs several sub-wizards one after another, one for each configurable component
	/// in the template, and shows their pages as one sequence.
	/// </summary>
	public class CTemplateWizard : SimpleCoverSheet.frmWizardBase
	{
		#region Members

		private List<SimpleCoverSheet.frmWizardBase> m_lstWizards = new List<SimpleCoverSheet.frmWizardBase>();
		private System.ComponentModel.Design.IDesignerHost m_Host;
		private SimpleCoverSheet.Templates.CCoversheetTemplate m_tltTemplate;
		private System.ComponentModel.IContainer components;
		private int m_iActiveWizard = -1;

		#endregion

		#region Construction/destruction

		/// <summary>
		/// Default constructor.
		/// </summary>
		public CTemplateWizard()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Constuctor.
		/// </summary>
		/// <param name="template">Template object containing template configuration.</param>
		public CTemplateWizard(SimpleCoverSheet.Templates.CCoversheetTemplate template)
			: base()
		{
			if (template == null)
				throw new ArgumentNullException("template");

			// The host must be resolved before the sub-wizards are collected, because each one is
			// constructed with it. It stays null when the coversheet has no Site.
			m_tltTemplate = template;
			if (m_tltTemplate.Coversheet != null && m_tltTemplate.Coversheet.Site != null)
				m_Host = m_tltTemplate.Coversheet.Site.GetService(typeof(IDesignerHost)) as IDesignerHost;

			GetConfigurationWizards(template.CoversheetTemplateElement.ChildElements);
			// Only the first page of the first sub-wizard is shown at start. The pages of later
			// sub-wizards are appended by CreatePagesSequence when the user reaches the end of the
			// current one.
			m_iActiveWizard = 0;
			if (m_lstWizards.Count > 0)
			{
				//Initialize wizard first.
				InitializeWizard(null, m_lstWizards[m_iActiveWizard].PagesInSequence, ESCSWizardMode.scsExportWizard);
				//Set first wizard's page.
				SetPagesSequence(new CWizardPageBase[] { m_lstWizards[m_iActiveWizard].PagesInSequence[0] });
			}
		}
		#endregion

		#region Properties

		#endregion

		#region Overrided methods
		protected override void SetActivePageValues()
		{
			//Nothing to set, because this wizard shouldn't't have any result.
		}

		/// <summary>
		/// Show configuration wizard only if there are some pages to show.
		/// </summary>
		protected override void OnShown(EventArgs e)
		{
			// No sub-wizard has pages, so there is nothing to configure and the dialog closes at
			// once with OK.
			if (m_lstWizards.Count == 0)
			{
				DialogResult = DialogResult.OK;
				return;
			}
			base.OnShown(e);
		}

		protected override void OnPageActivated()
		{
			SimpleCoverSheet.frmWizardBase cwz = GetComponentWizard(ActivePage);
			if (cwz != null)
			{
				// Tracks which sub-wizard owns the active page. It is -1 when the page belongs to
				// none of them.
				m_iActiveWizard = m_lstWizards.IndexOf(cwz);
				//Initialize control-wizard with page values.
				cwz.ActivatePage(ActivePage);
			}
			else
				m_iActiveWizard = -1;
			base.OnPageActivated();
		}

		/// <summary>
		/// If some of the sub-wizard return false, returns false as well.
		/// </summary>
		protected override bool SetSourceData(object sourceObject, Hashtable sourceData, string[] protectedProperties)
		{
			bool bRes = false;
			try
			{
				// Stops at the first sub-wizard that returns false. With no sub-wizards the result
				// is false.
				for (int i = 0; i < m_lstWizards.Count; i++)
				{
					bRes = m_lstWizards[i].SetSourceData(null);
					if (!bRes)
						return false;
				}
			}
			catch (Exception ex)
			{
				// After an exception the error is reported and false is returned.
				SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process
					(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
				bRes = false;
			}
			return bRes;
		}

		/// <summary>
		/// Configuration wizard has its own labels.
		/// </summary>
		protected override void SetNextButtonCaption()
		{
			// The final caption appears only on the last page of the last sub-wizard.
			if (this.ActivePage != null && m_lstWizards.Count - 1 == m_iActiveWizard && this.ActivePage.IsLastPage)
				SetNextButtonCaption(FinalButtonCaption);
			else
				SetNextButtonCaption(Localizer.Wizard_ButtonNext);
		}

		/// <summary>
		/// Previous button is enabled unless the first page of the first wizard is shown.
		/// </summary>
		protected override void SetPreviousButtonState()
		{
			// Indexes the first sub-wizard, so this assumes at least one exists. OnShown closes
			// the dialog before this point when none do.
			SetPreviousButtonState(m_iActiveWizard != 0 || m_lstWizards[0].PagesInSequence[0] != this.ActivePage);
		}

		/// <summary>
		/// Analyze whether user has reached the end of the configuration wizard or he need to move on to the another one.
		/// </summary>
		internal override void CreatePagesSequence(int currentPageNumber)
		{
			// On the last page of the current sub-wizard, its source data is committed first so
			// the next sub-wizard sees the resulting DataSource objects.
			if (ActivePage.IsLastPage && m_iActiveWizard >= 0 && m_iActiveWizard < m_lstWizards.Count - 1)
			{
				//Forse it to analize DataSource objects.
				m_lstWizards[m_iActiveWizard].SetSourceData(null);

				// The pages must be added to the form before they can be used in the sequence.
				AddPagesToForm(m_lstWizards[m_iActiveWizard + 1].PagesInSequence);
				//Use all constructed pages.
				SetPagesSequence(m_lstWizards[m_iActiveWizard + 1].PagesInSequence);
			}
			else
			{
				// The active sub-wizard decides what follows its own page (Pages of this form hold
				// only the first sub-wizard's pages); its remaining pages then follow here.
				SimpleCoverSheet.frmWizardBase cwz = m_lstWizards[m_iActiveWizard];
				cwz.CreatePagesSequence(cwz.Pages.IndexOf(ActivePage));
				frmWizard_PagesSequenceChanged(cwz, EventArgs.Empty);
			}
		}


		protected override void OnPageDeactivating(CWizardPageBase page, CancelEventArgs e)
		{
			base.OnPageDeactivating(page, e);
		}
		#endregion

		#region Methods
		/// <summary>
		/// Collects configuration wizards for all components with wizards.
		/// </summary>
		private void GetConfigurationWizards(SimpleCoverSheet.Templates.CTemplateElementCollection elementsCollection)
		{
			if (elementsCollection != null)
			{
				// An empty collection ends the recursion.
				if (elementsCollection.Count == 0)
					return;
				//DataActions component with set of items to wizards.
				if (m_tltTemplate.Coversheet.Container.Components[elementsCollection[0].ParentElement.Name] is CBindingSource)
				{
					// Under a binding source, the first child element gets the wizard and the
					// remaining children are added to it as objects instead of getting wizards of
					// their own. Children of this branch are not searched further.
					IComponent comp = m_tltTemplate.Coversheet.Container.Components[elementsCollection[0].Name];
					if (comp != null)
					{
						//Create configuration wizard for DataActions
						SimpleCoverSheet.frmWizardBase cwz = GetConfigurationWizardForComponent(comp);
						for (int i = 1; i < elementsCollection.Count; i++)
						{
							IComponent comp2 = m_tltTemplate.Coversheet.Container.Components[elementsCollection[i].Name];
							if (comp2 != null)
								cwz.AddWizardObject(comp2);
						}
						if (cwz.PagesInSequence.Length > 0)
						{
							cwz.PagesSequenceChanged += new EventHandler(frmWizard_PagesSequenceChanged);
							//Set captions for wizard.
							for (int i = 1; i <= cwz.PagesInSequence.Length; i++)
							{
								// Headers are taken from index 1: page i-1 uses header i. For
								// example, 3 pages use headers 1, 2 and 3.
								cwz.PagesInSequence[i - 1].MainCaption = elementsCollection[0].WizardHeaders[i].HeaderText;
								cwz.PagesInSequence[i - 1].DescriptionCaption = elementsCollection[0].WizardHeaders[i].Instructions;
							}
							// Only sub-wizards with at least one page are kept, so every listed
							// sub-wizard has a first page.
							m_lstWizards.Add(cwz);
						}
					}
					//All other components
				}
				else
				{
					for (int j = 0; j < elementsCollection.Count; j++)
					{
						IComponent comp = m_tltTemplate.Coversheet.Container.Components[elementsCollection[j].Name];
						if (comp != null)
						{
							SimpleCoverSheet.frmWizardBase cwz = GetConfigurationWizardForComponent(comp);
							//Calculate pages for the wizard.
							if (cwz.PagesInSequence.Length > 0)
							{
								cwz.PagesSequenceChanged += new EventHandler(frmWizard_PagesSequenceChanged);
								//Set captions for wizard.
								for (int i = 1; i <= cwz.PagesInSequence.Length; i++)
								{
									cwz.PagesInSequence[i - 1].MainCaption = elementsCollection[j].WizardHeaders[i].HeaderText;
									cwz.PagesInSequence[i - 1].DescriptionCaption = elementsCollection[j].WizardHeaders[i].Instructions;
								}
								m_lstWizards.Add(cwz);
							}
						}
						// The walk is depth-first: a component's wizard is listed before the
						// wizards of its children. A group element has no component, only children.
						if (elementsCollection[j].ChildElements != null)
							GetConfigurationWizards(elementsCollection[j].ChildElements);
					}
				}
			}
		}

		/// <summary>
		/// When the active sub-wizard changes its own sequence, the whole sequence is rebuilt from
		/// that sub-wizard's next pages.
		/// </summary>
		void frmWizard_PagesSequenceChanged(object sender, EventArgs e)
		{
			//Clear all pages
			this.ClearPageSequence();

			//Get next pages.
			AddPagesToForm(m_lstWizards[m_iActiveWizard].GetNextPages());
			SetPagesSequence(m_lstWizards[m_iActiveWizard].GetNextPages());
		}

		/// <summary>
		/// Returns sub-wizatd that contains the page object..
		/// </summary>
		private frmWizardBase GetComponentWizard(SimpleCoverSheet.CWizardPageBase page)
		{
			foreach (SimpleCoverSheet.frmWizardBase cwz in m_lstWizards)
			{
				for (int j = 0; j < cwz.PagesInSequence.Length; j++)
				{
					// Pages are matched by reference.
					if (cwz.PagesInSequence[j] == page)
						return cwz;
				}

			}
			return null;
		}

		private SimpleCoverSheet.frmWizardBase GetConfigurationWizardForComponent(IComponent component)
		{
			if (component == null)
				throw new ArgumentNullException("component");
			// Every sub-wizard runs in export mode. Component types not listed here throw
			// NotSupportedException.
			if (component is SimpleCoverSheet.CCoversheetFieldControl)
				return new SimpleCoverSheet.frmAddItemWizard(m_Host, (SimpleCoverSheet.CCoversheetFieldControl)component, ESCSWizardMode.scsExportWizard);
			if (component is CBindingSource)
				return new SimpleCoverSheet.frmAddDataSource(m_Host, (CBindingSource)component, ESCSWizardMode.scsExportWizard);
			if (component is CDataSourceConnection)
				return new SimpleCoverSheet.frmAddDataConnection(m_Host, (CDataSourceConnection)component, ESCSWizardMode.scsExportWizard);
			if (component is CTextLabel)
				return new SimpleCoverSheet.frmAddTextLabelWizard(m_Host, (SimpleCoversheet.Controls.CTextLabel)component, ESCSWizardMode.scsExportWizard);
			throw new NotSupportedException((component.GetType().ToString()));
		}

		private int GetActiveWizard()
		{
			for (int i = 0; i < m_lstWizards.Count; i++)
			{
				if (m_lstWizards[i].Contains(this.ActivePage))
					return i;
			}
			return -1;
		}
		#endregion

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
				if (components != null)
					components.Dispose();
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CTemplateWizard));
			((System.ComponentModel.ISupportInitialize)(this.picTopImage)).BeginInit();
			this.SuspendLayout();
			// 
			// CTemplateWizard
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.ClientSize = new System.Drawing.Size(521, 409);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "CTemplateWizard";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			((System.ComponentModel.ISupportInitialize)(this.picTopImage)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion
	}
}
