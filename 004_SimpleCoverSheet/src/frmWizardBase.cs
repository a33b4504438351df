/*
 * Hosts a multi-page wizard dialog that edits the properties of a designer object. Property values
 * are read by TypeDescriptor into a snapshot Hashtable and a working copy. Each page loads the
 * working copy when activated and hands back its values when left, and on an OK close the changed
 * entries are written back to the object and to any extra objects. Pages are held in a one-based
 * catalogue filled by InitializeWizard, while the visiting order is a linked list that
 * SetPagesSequence and CreatePagesSequence extend as the user moves forward. The Back button, the
 * Next button and the finish caption are refreshed after each activation or sequence change.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using SimpleCoverSheet.Utils;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Designer.Services;
using SimpleCoverSheet.Configuration;

namespace SimpleCoverSheet
{
    public class frmWizardBase : Form
    {
        #region Constants

        /// <summary>
        /// Both finish captions are read from Localizer once, when the type is first used;
        /// InitializeWizard picks one of them by wizard mode.
        /// </summary>
        private static string FINISH_CAPTION_INSERT = Localizer.Wizard_ButtonInsert;
        private static string FINISH_CAPTION_UPDATE = Localizer.Wizard_ButtonUpdate;
        /// <summary>
        /// Gap in pixels between the upper bevel line and a page that is not centred, used by
        /// GetLocationForPage.
        /// </summary>
        private const int INT_TOP_PADDING = 10;

        #endregion

        #region Fields
        
        /// <summary>
        /// Caption shown on Next when the active page is last. DeactivateCurrentPage compares the
        /// button text with the ordinary Next caption, so the two must differ.
        /// </summary>
        private string m_sFinalButtonCaption;
        /// <summary>
        /// One-based page catalogue: after InitializeWizard, index 0 holds null, so page N sits at
        /// index N and CreatePagesSequence can use IndexOf plus one.
        /// </summary>
        private List<CWizardPageBase> m_lstPagesCollection = new List<CWizardPageBase>();
        /// <summary>
        /// Pages in visiting order, extended as the user moves forward; m_llnCurrentPage is either
        /// a node of this list or null.
        /// </summary>
        private LinkedList<CWizardPageBase> m_lwpPages = new LinkedList<CWizardPageBase>();
        private LinkedListNode<CWizardPageBase> m_llnCurrentPage;
        private ESCSWizardMode m_ewmWizardMode;
        private object m_oWizardObject;
        /// <summary>
        /// Snapshot taken when the wizard object is set; SetSourceData skips entries whose value is
        /// still the same object as the one held here.
        /// </summary>
        private Hashtable m_htWizardObjectInitialData;
        /// <summary>
        /// Working copy that pages read on activation and replace on deactivation.
        /// </summary>
        private Hashtable m_htWizardObjectData;
        /// <summary>
        /// Keys that the parameterless ResetData leaves untouched; defaults to Name and Site.
        /// </summary>
        private ArrayList m_alResetProtectedProperties;
        /// <summary>
        /// Names of the properties copied from the wizard object; when null, GetSourceData fills it
        /// with every property the TypeDescriptor reports.
        /// </summary>
        private List<string> m_lstEditableProperties;

		//Data from Visual Studio Designer
        private IDesignerHost m_Host;
		private INameCreationService m_svcNameCreationService;
		private IDataSourceProviderService m_svcDataSourceProviderService;
		private CIterationNumberingService m_svcIterationNumberingService;
        /// <summary>
        /// Becomes true on the first AddWizardObject call, which is also when the extra-object list
        /// is created.
        /// </summary>
        private bool m_bHasMultipleSources;
        private List<object> m_oAdditionalWizObjects;

        #endregion

        #region Events

        public event EventHandler PagesSequenceChanged;

        /// <summary>
        /// Runs after SetPagesSequence rebuilds the list. The buttons are refreshed because the
        /// current page may have gained or lost neighbours.
        /// </summary>
        protected virtual void OnPageSequenceChanged()
        {
            if (PagesSequenceChanged != null)
                PagesSequenceChanged(this, EventArgs.Empty);

            SetPreviousButtonState();
            SetNextButtonCaption();
        }

		#endregion

		#region Properties

        public FillOrder FillOrder
        {
            get { return m_eFillOrder; }
            set { m_eFillOrder = value; }
        }

        protected string FinalButtonCaption
        {
            get { return m_sFinalButtonCaption; }
        }

        public List<CWizardPageBase> Pages
        {
            get
            {
                return m_lstPagesCollection;
            }
        }

        /// <summary>
        /// Returns a copy, so callers cannot change the sequence through the array.
        /// </summary>
        public CWizardPageBase[] PagesInSequence
        {
            get
            {
                CWizardPageBase[] pages = new CWizardPageBase[m_lwpPages.Count];
                m_lwpPages.CopyTo(pages, 0);
                return pages;
            }
        }

        /// <summary>
        /// Null until SetPagesSequence first runs, and again after the active page is removed with
        /// no predecessor.
        /// </summary>
        public CWizardPageBase ActivePage
        {
            get
            {
                if (m_llnCurrentPage == null)
                    return null;

                return m_llnCurrentPage.Value;
            }
        }

        /// <summary>
        /// Null both when no page is active and when the active page ends the sequence.
        /// </summary>
        public CWizardPageBase NextPage
        {
            get
            {
                CWizardPageBase nextPage = null;
                if (this.m_llnCurrentPage != null && this.m_llnCurrentPage.Next != null)
                {
                    nextPage = this.m_llnCurrentPage.Next.Value;
                }
                return nextPage;
            }
        }
        
        public ESCSWizardMode WizardMode
        { 
            get
            {
                return m_ewmWizardMode;
            }
        }

        public object WizardObject
        {
            get
            {
                return m_oWizardObject;
            }
            set
            {
                SetWizardObjectData(value);
            }
        }

        public Hashtable WizardObjectData
        {
            get
            {
                // The getter returns a shallow clone: adding or removing keys on it leaves the
                // working copy alone, but mutable values inside are shared.
                return (Hashtable)m_htWizardObjectData.Clone();
            }
            protected set
            {
                m_htWizardObjectData = value;
            }
        }

        internal virtual INameCreationService NameCreationService
		{
			get
			{
				return m_svcNameCreationService;
			}
		}

        internal virtual IDataSourceProviderService DataSourceProviderService
		{
			get
			{
				return m_svcDataSourceProviderService;
			}
		}

        internal virtual CIterationNumberingService IterationNumberingService
		{
			get
			{
				return m_svcIterationNumberingService;
			}
		}

        protected virtual ArrayList ProtectedProperties
        {
            get
            {
                return m_alResetProtectedProperties;
            }
            set
            {
                m_alResetProtectedProperties = value;
            }
        }

        protected virtual List<string> PropertiesForEdit
        {
            get
            {
                return m_lstEditableProperties;
            }
            set
            {
                // Only a different list reference triggers a reload. The reloaded working copy
                // replaces any page edits, while the initial snapshot stays as it was.
                if (m_lstEditableProperties != value)
                {
                    m_lstEditableProperties = value;
                    m_htWizardObjectData = GetSourceData(m_oWizardObject);
              }
            }
        }

		#endregion

		#region Constructors
		public frmWizardBase()
		{
			InitializeComponent();

            // Runs before any object is set, so ResetData has its protected keys from the start.
            SetDefaultProtectedProperties();

            // A logocs.ico in the startup folder wins over Logo.ico; with neither, the form keeps
            // its default icon.
            if (System.IO.File.Exists(Application.StartupPath + "\\logocs.ico"))
            {
                this.Icon = new Icon(Application.StartupPath + "\\logocs.ico");
            }
            else
            {
                if (System.IO.File.Exists(Application.StartupPath + "\\Logo.ico"))
                {
                    this.Icon = new Icon(Application.StartupPath + "\\Logo.ico");
                }
            }

            m_bHasMultipleSources = false;
		}

        /// <summary>
        /// Calls the parameterless constructor first, so the controls exist before the services and
        /// object data are set.
        /// </summary>
        public frmWizardBase(IDesignerHost host, object wizardObject, ESCSWizardMode mode) : this()
		{
			m_Host = host;
			m_ewmWizardMode = mode;

            // With a null host all three services stay null. ValidateControlName then accepts any
            // name, and CreateNameForNewControl falls back to its fixed name.
            if (m_Host != null)
            {
                m_svcNameCreationService = host.GetService(typeof(INameCreationService)) as INameCreationService;
                m_svcDataSourceProviderService = host.GetService(typeof(IDataSourceProviderService)) as IDataSourceProviderService;
                m_svcIterationNumberingService = host.GetService(typeof(CIterationNumberingService)) as CIterationNumberingService;
            }
            //Copy wizard object's property values to Hashtable
            SetWizardObjectData(wizardObject);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Extra objects receive the same working data as the main object in
        /// SetSourceData(string[]), but their values are never read.
        /// </summary>
        public void AddWizardObject(object wizardObject)
		{
            if (!m_bHasMultipleSources)
            {
                m_bHasMultipleSources = true;
                m_oAdditionalWizObjects = new List<object>();
            }

            m_oAdditionalWizObjects.Add(wizardObject);
        }

        public void ActivatePage(CWizardPageBase page)
        {
            if (page == null)
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "page"));

            // Contains and Find both match the first node holding this page, so a page listed
            // twice is activated at its first place.
            if (!m_lwpPages.Contains(page))
                throw new InvalidOperationException("Could not activate wizard page.");

            this.ActivatePage(m_lwpPages.Find(page));
        }

        public virtual void SetPagesSequence(CWizardPageBase[] pages)
        {
            // Clearing runs before the null check, so a null argument still trims the sequence
            // back to the current page.
            ClearPageSequence();

            if (pages == null)
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "pages"));

            for (int i = 0; i < pages.Length; i++)
            {
                // In Customization mode only pages marked for template configuration or as key
                // pages are queued; in other modes every page given is queued.
                if (this.WizardMode != ESCSWizardMode.Customization ||
                    (pages[i].IncludeIntoTemplateConfiguration || pages[i].IsKeyPage))
                {
                    m_lwpPages.AddLast(pages[i]);
                }
            }
            OnPageSequenceChanged();

            // The first call, with nothing active, makes the head of the list current without
            // showing it; InitializePages or ActivateFirstDesignerPage shows it later.
            if (m_llnCurrentPage == null)
                m_llnCurrentPage = m_lwpPages.First;
        }

        /// <summary>
        /// Falls back to the fixed name when the naming service, the host or its container is
        /// missing.
        /// </summary>
        public virtual string CreateNameForNewControl(Type controlType)
        {
            string name = "CoversheetControl";

            if (m_svcNameCreationService != null && m_Host != null && m_Host.Container != null)
                name = m_svcNameCreationService.CreateName(m_Host.Container, controlType);

            return name;
        }

        public void ClearPageSequence()
        {
            // Drops the pages after the current one so that a new branch can be appended; with no
            // current page, the loop runs until the list is empty.
            while (m_lwpPages.Count > 0 && m_llnCurrentPage != m_lwpPages.Last)
            {
                m_lwpPages.RemoveLast();
            }
        }

        /// <summary>
        /// Example: with keys Name, Text and Visible and the default protection, only Text and
        /// Visible are passed to ResetData(ICollection).
        /// </summary>
        public virtual void ResetData()
        {
            //Remove protected properties from the list
            ArrayList arControlKeys = new ArrayList(m_htWizardObjectData.Keys);
            if (m_alResetProtectedProperties != null)
            {
                foreach (object obj in m_alResetProtectedProperties)
                {
                    arControlKeys.Remove(obj);
                }
            }

            ResetData(arControlKeys);
        }

        public void RemovePageFromSequence(CWizardPageBase pageToRemove)
        {
            if (pageToRemove == null)
                throw new ArgumentNullException("pageToRemove");

            // FindLast is used, so when a page appears twice, the later entry is removed.
            LinkedListNode<CWizardPageBase> pageNode = m_lwpPages.FindLast(pageToRemove);
            if (pageNode != null)
            {
                // Passes the last-page flag back so the Next button shows the finish caption on
                // the new tail.
                if (pageNode.Value.IsLastPage && pageNode.Previous != null)
                {
                    pageNode.Previous.Value.IsLastPage = true;
                }

                LinkedListNode<CWizardPageBase> previousNode = pageNode.Previous;
                m_lwpPages.Remove(pageNode);

                if (m_lwpPages.Count <= 0)
                    btnNext.Enabled = false;

                // Removing the active page moves to its predecessor; when there is none, the page
                // is deactivated and nothing is current.
                if (pageNode == m_llnCurrentPage)
                {
                    if (previousNode != null)
                    {
                        ActivatePage(previousNode);
                    }
                    else
                    {
                        DeactivateCurrentPage();
                        m_llnCurrentPage = null;
                    }
                }
            }
        }

        /// <summary>
        /// Writes the same working data to the main object and then to each extra object, skipping
        /// protected names and stopping with false at the first failure.
        /// </summary>
        public bool SetSourceData(string[] protectedProperties)
        {
            // WizardObjectData hands out a clone, so each write reads from a fresh copy of the
            // working table.
            if (!SetSourceData(this.WizardObject, this.WizardObjectData, protectedProperties))
                return false;

            if (m_bHasMultipleSources)
            {
                foreach (object source in m_oAdditionalWizObjects)
                {
                    if (!SetSourceData(source, this.WizardObjectData, protectedProperties))
                        return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Expects an active page. Walks from its node to the tail and returns the pages after it,
        /// or an empty array when it is last.
        /// </summary>
        public CWizardPageBase[] GetNextPages()
        {
            List<CWizardPageBase> pages = new List<CWizardPageBase>();
            for (LinkedListNode<CWizardPageBase> pageNode = m_llnCurrentPage; pageNode.Next != null; pageNode = pageNode.Next)
            {
                pages.Add(pageNode.Next.Value);
            }
            return pages.ToArray();
        }

        /// <summary>
        /// Without a naming service, every name passes with an empty message.
        /// </summary>
        internal bool ValidateControlName(string name, out string errorMessage)
		{
            if (this.NameCreationService == null)
            {
                errorMessage = string.Empty;
                return true;
            }
			
			bool bNameIsValid = false;
			errorMessage = String.Format(Localizer.InvalidName, name);
            // The project's own service supplies a specific message; the plain interface only
            // answers yes or no, leaving the generic invalid-name text.
            CNameCreationService service = NameCreationService as CNameCreationService;
            if (service != null)
                bNameIsValid = service.IsNameValid(name, out errorMessage); 
            else
				bNameIsValid = NameCreationService.IsValidName(name);

            //Added this extra code to validate names of controls that already exist, this case will happen
            //if you edit a control from an exiting wizard because when the wizard page is validated we try 
            //to create a name from values input in the page
			IComponent component = m_oWizardObject as IComponent;
			if (!bNameIsValid && component != null && component.Site != null)
				bNameIsValid = (name == component.Site.Name);
			
			// On success the message is replaced with the valid-name text, whichever check passed.
			if (bNameIsValid)
				errorMessage = Localizer.CNameCreationService_NameIsValid;
			
			return bNameIsValid;
		}

        #endregion

        #region Virtual Members

        /// <summary>
        /// Pages are added and the current one is shown before base.OnShown raises Shown, so
        /// frmWizardBase_Shown sees the filled catalogue.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            InitializePages();
            base.OnShown(e);
        }

        /// <summary>
        /// Derived wizards call this to set the mode, finish caption, header image and catalogue;
        /// it does not build the sequence.
        /// </summary>
        protected virtual void InitializeWizard(Image image, CWizardPageBase[] pages, ESCSWizardMode wizardMode)
        {
            m_ewmWizardMode = wizardMode;

            if (m_ewmWizardMode == ESCSWizardMode.InsertControl)
                m_sFinalButtonCaption = FINISH_CAPTION_INSERT;
            else
                m_sFinalButtonCaption = FINISH_CAPTION_UPDATE;

            picTopImage.Image = image;

            // Example: three pages give the list null, P1, P2, P3, so P2 is at index 2.
            m_lstPagesCollection = new List<CWizardPageBase>(pages.Length + 1);
			//Dummy object to work with one indexing
            m_lstPagesCollection.Add(null);
            for (int i = 0; i < pages.Length; i++)
            {
                m_lstPagesCollection.Add(null);
                m_lstPagesCollection[i + 1] = pages[i];
            }
        }

        /// <summary>
        /// Queues the catalogue page that follows currentPageNumber; at the last catalogue index
        /// nothing is added. Because SetPagesSequence clears first, any pages after the current
        /// node are replaced.
        /// </summary>
        internal virtual void CreatePagesSequence(int currentPageNumber)
        {
            if (currentPageNumber + 1 < this.Pages.Count)
                this.SetPagesSequence(new[] { this.Pages[currentPageNumber + 1] });
        }

        /// <summary>
        /// Loads the working data into the page before refreshing Back and Next.
        /// </summary>
        protected virtual void OnPageActivated()
        {
            SetActivePageValues();

            SetPreviousButtonState();

            SetNextButtonCaption();
        }

        /// <summary>
        /// Derived wizards set e.Cancel to keep the user on the page; DeactivateCurrentPage then
        /// changes nothing.
        /// </summary>
        protected virtual void OnPageDeactivating(CWizardPageBase page, System.ComponentModel.CancelEventArgs e)
        { }

        protected virtual void SetActivePageValues()
        {
            ActivePage.SetPageValues(m_htWizardObjectData);
        }

        /// <summary>
        /// Reads values by TypeDescriptor into a new table keyed by property name, skipping names
        /// with no matching descriptor. On an exception the error is reported and the entries read
        /// so far are returned; a null object gives an empty table.
        /// </summary>
        protected virtual Hashtable GetSourceData(object sourceObject)
        {
            Hashtable htSourceData = new Hashtable();
            if (sourceObject != null)
            {
                try
                {
                    PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(sourceObject);
                    // The first object read fixes the editable list for later calls unless
                    // PropertiesForEdit replaces it.
                    if (m_lstEditableProperties == null)
                    {
                        m_lstEditableProperties = new List<string>();
                        for (int i = 0; i < pdc.Count; i++)
                        {
                            m_lstEditableProperties.Add(pdc[i].Name);
                        }
                    }

                    for (int i = 0; i < m_lstEditableProperties.Count; i++)
                    {
                        //Extract property descriptor by name 
                        PropertyDescriptor pd = pdc[m_lstEditableProperties[i]];
                        if (pd != null)
                        {
                            htSourceData.Add(m_lstEditableProperties[i], pd.GetValue(sourceObject));
                        }
                    }
                }
                catch (Exception ex)
                {
                    ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
                }
            }
            return htSourceData;
        }

        /// <summary>
        /// Writes each unprotected entry back through reflection when its property exists and has a
        /// setter. Returns false only when an exception was caught and reported, so a null object
        /// still counts as success.
        /// </summary>
        protected virtual bool SetSourceData(object sourceObject, Hashtable sourceData, string[] protectedProperties)
        {
            bool bResult = false;

            try
            {
                if (sourceObject != null)
                {
                    Type type = sourceObject.GetType();
                    foreach (DictionaryEntry deEntry in sourceData)
                    {
                        //Get property name
                        string sPropertyName = deEntry.Key as string;

                        if (protectedProperties == null || Array.IndexOf(protectedProperties, sPropertyName) == -1)
                        {
                            // The table values are typed as object, so this is a reference
                            // comparison against the initial snapshot.
                            if (sPropertyName != null && sourceData[sPropertyName] != m_htWizardObjectInitialData[sPropertyName])
                            {
                                //Get property info
                                PropertyInfo propertyInfo = type.GetProperty(sPropertyName);
                                if (propertyInfo != null && propertyInfo.CanWrite)
                                {
                                    propertyInfo.SetValue(sourceObject, deEntry.Value, null);
                                }
                            }
                        }
                    }

                    // An IterationOrderValue entry is also handed to the numbering service, which
                    // receives null when the object is not a CCoversheetFieldControl.
                    if (sourceData.ContainsKey("IterationOrderValue") && m_svcIterationNumberingService != null)
                    {
                        // set the iteration order using the helper service
                        int iterationValue = Convert.ToInt32(sourceData["IterationOrderValue"].ToString());
                        m_svcIterationNumberingService.ReorderIterationOrderNumbers(sourceObject as CCoversheetFieldControl, iterationValue);
                    }
                }

                bResult = true;
            }
            catch(Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
            }

            return bResult;
        }

        /// <summary>
        /// In EditControl mode, and in Customization mode with pages queued, the sequence is first
        /// grown until its tail is marked last. Then the given page is shown, or the first page if
        /// the given one is not queued.
        /// </summary>
        protected virtual void ActivateFirstDesignerPage(CWizardPageBase wizardPageToActivate)
        {
            if (m_ewmWizardMode == ESCSWizardMode.EditControl ||
                (m_ewmWizardMode == ESCSWizardMode.Customization &&
                    m_lwpPages.Count > 0))
            {
                //Prepare the next pages only
                while (!m_lwpPages.Last.Value.IsLastPage)
                {
                    CWizardPageBase wizardPage = m_lwpPages.Last.Value;
                    CreatePagesSequence(Pages.IndexOf(m_lwpPages.Last.Value));
                    if (wizardPage == m_lwpPages.Last.Value)
                    {
                        //cannot find next page to insert
                        wizardPage.IsLastPage = true;
                    }
                }
            }

            LinkedListNode<CWizardPageBase> pageToActivate = m_lwpPages.FindLast(wizardPageToActivate);
            if (pageToActivate == null)
                pageToActivate = m_lwpPages.First;

            ActivatePage(pageToActivate);
        }

        /// <summary>
        /// Keys missing from the working data or holding null are skipped. Each other key gets its
        /// DefaultValueAttribute value if the property declares one, else the type default for a
        /// value type, else null.
        /// </summary>
        protected void ResetData(ICollection keysOfFieldsToReset)
        {
            Type tyDefaultValue = typeof(DefaultValueAttribute);

            PropertyDescriptorCollection pdc = null;
            if (m_oWizardObject != null)
                pdc = TypeDescriptor.GetProperties(m_oWizardObject);

            foreach (object objField in keysOfFieldsToReset)
            {
                if (objField != null && m_htWizardObjectData[objField] != null)
                {
                    string sField = objField as string;
                    Type tyValue = m_htWizardObjectData[objField].GetType();
                    PropertyDescriptor property = null;
                    if (!string.IsNullOrEmpty(sField) && pdc != null)
                        property = pdc.Find(sField, false);  //we try to see if the property name has a DefaultValueAttribute

                    if (property != null && CUtils.AttributeCollectionContainsType(property.Attributes, tyDefaultValue))
                    {   //If DefaultValueAttribute exist use the value that it specifies
                        DefaultValueAttribute defValueAttribute = (DefaultValueAttribute)property.Attributes[tyDefaultValue];
                        m_htWizardObjectData[objField] = defValueAttribute.Value;
                    }
                    else if (tyValue.IsValueType)
                        m_htWizardObjectData[objField] = Activator.CreateInstance(tyValue);
                    else
                        m_htWizardObjectData[objField] = null;
                }
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// On OK, a failed write keeps the form open; any other close, such as Cancel, leaves the
        /// object unchanged.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            try
            {
                if(this.DialogResult == DialogResult.OK)
                {
                    e.Cancel = !SetSourceData(m_oWizardObject, m_htWizardObjectData, null);
                }
            }
            catch (Exception ex)
            {
                e.Cancel = true;
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
            }

            base.OnFormClosing(e);
        }

        /// <summary>
        /// Does nothing when no page is active.
        /// </summary>
        protected virtual void SetNextButtonCaption()
        {
            if (this.ActivePage != null)
            {
                if (this.ActivePage.IsLastPage)
                    this.btnNext.Text = m_sFinalButtonCaption;
                else
                    this.btnNext.Text = Localizer.Wizard_ButtonNext;
            }
        }

        protected virtual void SetPreviousButtonState()
        {
            // Back is enabled only when the current node has a predecessor.
            this.btnBack.Enabled = m_llnCurrentPage != null && m_llnCurrentPage.Previous != null;
        }

        /// <summary>
        /// These overloads let derived wizards set the buttons directly, bypassing the page-based
        /// rules above.
        /// </summary>
        protected void SetNextButtonCaption(string text)
        {
            this.btnNext.Text = text;
        }

        protected void SetPreviousButtonState(bool enabledState)
        {
            this.btnBack.Enabled = enabledState;
        }

        /// <summary>
        /// Adds all the specified wizard pages to the wizard form
        /// </summary>
        /// <param name="pages">The pages to add to the form</param>
        protected void AddPagesToForm( CWizardPageBase[] pages )
        {
            for( int i = 0; i < pages.Length; i++ )
            {
                // Pages already on the form are skipped, so repeated calls add no duplicate
                // handlers.
                if( !this.Controls.Contains( pages[ i ] ) )
                {
                    AddPageToForm( pages[ i ] );
                    // The Resize handler re-centres the page whenever its size changes.
                    pages[ i ].Resize += new EventHandler( Wizard_Resize );
                    pages[ i ].Location = GetLocationForPage( pages[ i ] );
                }
            }
        }
        #endregion

        #region Excluded Designer Methods

        /// <summary>
        /// The catalogue is empty only when InitializeWizard was never called, because that method
        /// always adds the index-0 placeholder; such a wizard closes with OK at once.
        /// </summary>
        private void frmWizardBase_Shown(object sender, EventArgs e)
        {
            if (this.m_lstPagesCollection.Count == 0) // the Add Template Control Wizard Form does not have any pages so it can go!!
                base.DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Sets the current node before OnPageActivated, since SetActivePageValues reads
        /// ActivePage. A null node or null page throws.
        /// </summary>
        private void ActivatePage(LinkedListNode<CWizardPageBase> pageNode)
        {
            if (pageNode == null)
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "pageNode"));
            if (pageNode.Value == null)
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "pageNode.Value"));

            this.m_llnCurrentPage = pageNode;
            pageNode.Value.Visible = true;
            if (pageNode.Value.FirstPageControl != null)
                pageNode.Value.FirstPageControl.Focus();

            this.lblMainCaption.Text = pageNode.Value.MainCaption;
            this.lblDescriptionCaption.Text = pageNode.Value.DescriptionCaption;

            OnPageActivated();
        }

        /// <summary>
        /// Returns false and changes nothing when OnPageDeactivating cancels. Otherwise the page's
        /// values replace the working data, and if Next still shows its ordinary caption, the
        /// sequence after this page is rebuilt from the catalogue before the page is hidden.
        /// </summary>
        private bool DeactivateCurrentPage()
        {
            CancelEventArgs e = new CancelEventArgs();
            OnPageDeactivating(m_llnCurrentPage.Value, e);
            if (e.Cancel)
                return false;

            lblMainCaption.Text = lblDescriptionCaption.Text = null;
            m_htWizardObjectData = (Hashtable)this.ActivePage.GetPageValues();

            // A node already taken out by RemovePageFromSequence fails this check, so no sequence
            // is rebuilt for it.
            if (m_llnCurrentPage != null && m_lwpPages.Contains(m_llnCurrentPage.Value))
            {
                // Back also passes through here, so leaving a non-final page backwards rebuilds
                // the pages that follow it too.
                if (this.btnNext.Text == Localizer.Wizard_ButtonNext)
                {
                    CreatePagesSequence(Pages.IndexOf(m_llnCurrentPage.Value));
                }
            }

            m_llnCurrentPage.Value.Visible = false;

            return true;
        }

        private void btnBack_Click(object sender, EventArgs e)
        {
            // Back needs a predecessor and a deactivation that was not cancelled.
            if (m_llnCurrentPage.Previous != null && DeactivateCurrentPage())
            {
                ActivatePage(m_llnCurrentPage.Previous);
            }
        }

        private void btnNext_Click(object sender, EventArgs e)
        {
            // Next does nothing without an active page or when the page reports invalid input.
            if (m_llnCurrentPage == null || m_llnCurrentPage.Value == null)
                return;

            if (!m_llnCurrentPage.Value.IsPageValid())
                return;

            ActivateNextPage();
        }

        private void ActivateNextPage()
        {
            // if there is a next page then make sure to activate it
            if (this.DeactivateCurrentPage())
            {
                // Deactivation may just have appended a page. Without one, setting DialogResult
                // closes the form, and OnFormClosing writes the data.
                if (m_llnCurrentPage.Next != null)
                {
                    ActivatePage(m_llnCurrentPage.Next);
                }
                else
                    DialogResult = DialogResult.OK;
            }
        }

        /// <summary>
        /// Every catalogue page is added hidden and positioned, and the null placeholder at index 0
        /// is skipped.
        /// </summary>
        private void InitializePages()
        {
            if (m_lstPagesCollection == null || m_lstPagesCollection.Count == 0)
                return;

            for (int i = 0; i < m_lstPagesCollection.Count; i++)
            {
                if (m_lstPagesCollection[i] != null)
                {
                    AddPageToForm(m_lstPagesCollection[i]);
                    m_lstPagesCollection[i].Resize += new EventHandler(Wizard_Resize);
                }
            }

            SetPagesLocation();

            // A page made current by SetPagesSequence before the form was shown becomes visible
            // here.
            if (m_llnCurrentPage != null)
                ActivatePage(m_llnCurrentPage);
        }

        private Control AddPageToForm(Control wzpPage)
        {
            wzpPage.Visible = false;
            this.Controls.Add(wzpPage);
            return wzpPage;
        }

        private void Wizard_Resize(object sender, EventArgs e)
        {
            CWizardPageBase page = sender as CWizardPageBase;
            if (page != null)
                page.Location = GetLocationForPage(page);
        }

        /// <summary>
        /// Centres the page within the width of lblBevel1, shifted by the page padding. Vertically
        /// it is centred between the bevels for MiddleCenter alignment, or else placed just below
        /// the upper bevel. Example: bevel width 500 at left 0, bevel tops 60 and 300, and a 400 by
        /// 200 page with no padding give X 50 and Y 80, or Y 70 when not centred.
        /// </summary>
        private Point GetLocationForPage(CWizardPageBase page)
        {
            Point pointResult;
            pointResult = new Point();
            int iTotalWidth = this.lblBevel1.Width;
            int iTotalHeight = (lblBevel1.Top - lblBevel2.Top);

            if (page.PageAlignment == ContentAlignment.MiddleCenter)
                pointResult.Y = (iTotalHeight - page.Height) / 2 + lblBevel2.Top;
            else
                pointResult.Y = lblBevel2.Top + INT_TOP_PADDING;
                
            pointResult.X = (iTotalWidth - page.Width - page.Padding.Left + page.Padding.Right) / 2 + lblBevel1.Left;
            return pointResult;
        }

        private void SetPagesLocation()
        {
            for (int i = 0; i < m_lstPagesCollection.Count; i++)
            {
                if (m_lstPagesCollection[i] != null)
                {
                    m_lstPagesCollection[i].Location = GetLocationForPage(m_lstPagesCollection[i]);
                }
            }
        }

        /// <summary>
        /// Stores the object, takes the snapshot and clones it into the working copy; any exception
        /// is reported and the remaining steps are skipped.
        /// </summary>
        private void SetWizardObjectData(object wizardObject)
        {
            try
            {
                m_oWizardObject = wizardObject;
                m_htWizardObjectInitialData = GetSourceData(m_oWizardObject);
                m_htWizardObjectData = (Hashtable)m_htWizardObjectInitialData.Clone();
            }
            catch(Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
            }
        }

        private void SetDefaultProtectedProperties()
        {
            // ResetData never clears these two keys unless ProtectedProperties is replaced.
            m_alResetProtectedProperties = new ArrayList(new string[] { "Name", "Site" });
        }

        /// <summary>
        /// Releases the designer-created components along with the form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

#region Component Designer generated code
		/// <summary>
		/// Designer-generated layout. Next is the AcceptButton and Cancel the CancelButton; Cancel
		/// also sets DialogResult Cancel, so OnFormClosing skips the write.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager( typeof( frmWizardBase ) );
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnNext = new System.Windows.Forms.Button();
			this.btnBack = new System.Windows.Forms.Button();
			this.picTopImage = new System.Windows.Forms.PictureBox();
			this.lblBevel1 = new System.Windows.Forms.Label();
			this.lblBevel2 = new System.Windows.Forms.Label();
			this.pnlTop = new System.Windows.Forms.Panel();
			this.lblDescriptionCaption = new System.Windows.Forms.Label();
			this.lblMainCaption = new System.Windows.Forms.Label();
			( ( System.ComponentModel.ISupportInitialize )( this.picTopImage ) ).BeginInit();
			this.pnlTop.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnCancel
			// 
			resources.ApplyResources( this.btnCancel, "btnCancel" );
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			// 
			// btnNext
			// 
			resources.ApplyResources( this.btnNext, "btnNext" );
			this.btnNext.Name = "btnNext";
			this.btnNext.UseVisualStyleBackColor = true;
			this.btnNext.Click += new System.EventHandler( this.btnNext_Click );
			// 
			// btnBack
			// 
			resources.ApplyResources( this.btnBack, "btnBack" );
			this.btnBack.Name = "btnBack";
			this.btnBack.UseVisualStyleBackColor = true;
			this.btnBack.Click += new System.EventHandler( this.btnBack_Click );
			// 
			// picTopImage
			// 
			resources.ApplyResources( this.picTopImage, "picTopImage" );
			this.picTopImage.Name = "picTopImage";
			this.picTopImage.TabStop = false;
			// 
			// lblBevel1
			// 
			resources.ApplyResources( this.lblBevel1, "lblBevel1" );
			this.lblBevel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.lblBevel1.Name = "lblBevel1";
			// 
			// lblBevel2
			// 
			resources.ApplyResources( this.lblBevel2, "lblBevel2" );
			this.lblBevel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.lblBevel2.Name = "lblBevel2";
			// 
			// pnlTop
			// 
			this.pnlTop.BackColor = System.Drawing.SystemColors.Window;
			this.pnlTop.Controls.Add( this.lblDescriptionCaption );
			this.pnlTop.Controls.Add( this.lblMainCaption );
			this.pnlTop.Controls.Add( this.picTopImage );
			resources.ApplyResources( this.pnlTop, "pnlTop" );
			this.pnlTop.Name = "pnlTop";
			// 
			// lblDescriptionCaption
			// 
			resources.ApplyResources( this.lblDescriptionCaption, "lblDescriptionCaption" );
			this.lblDescriptionCaption.Name = "lblDescriptionCaption";
			// 
			// lblMainCaption
			// 
			resources.ApplyResources( this.lblMainCaption, "lblMainCaption" );
			this.lblMainCaption.Name = "lblMainCaption";
			// 
			// frmWizardBase
			// 
			this.AcceptButton = this.btnNext;
			resources.ApplyResources( this, "$this" );
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.btnCancel;
			this.Controls.Add( this.pnlTop );
			this.Controls.Add( this.lblBevel2 );
			this.Controls.Add( this.lblBevel1 );
			this.Controls.Add( this.btnBack );
			this.Controls.Add( this.btnCancel );
			this.Controls.Add( this.btnNext );
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.KeyPreview = true;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmWizardBase";
			this.ShowInTaskbar = false;
			this.Shown += new System.EventHandler( this.frmWizardBase_Shown );
			( ( System.ComponentModel.ISupportInitialize )( this.picTopImage ) ).EndInit();
			this.pnlTop.ResumeLayout( false );
			this.pnlTop.PerformLayout();
			this.ResumeLayout( false );

		}
#endregion

        private System.ComponentModel.IContainer components;
        private Button btnCancel;
        /// <summary>
        /// The two bevel labels frame the page area that GetLocationForPage uses to place pages.
        /// </summary>
        private Label lblBevel1;
        private Label lblBevel2;
        private Panel pnlTop;
        internal Button btnNext;
        internal Button btnBack;
        protected PictureBox picTopImage;
        private Label lblMainCaption;
        private Label lblDescriptionCaption;
        #endregion

        #region Fields
        /// <summary>
        /// Backing field for the FillOrder property; nothing else in this class reads it.
        /// </summary>
        private FillOrder m_eFillOrder;
        #endregion
    }
}
