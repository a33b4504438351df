/*
 * Hosts the design surface of a cover sheet and ties the designer services together. The
 * constructor registers every service first, then runs CDefaultDesignerLoader while the loading
 * flag is set, so components it adds are treated as existing ones. CDesignComponentContainer.Add
 * names each component, sites it with a CComponentSite and asks the host for a designer; the first
 * component added becomes the root and gets none. Removal goes the other way: the container calls
 * ReleaseComponent to drop the designer and the selection. Transactions nest on a stack whose
 * depth tells the close events whether the outermost one is ending.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Drawing.Design;
using SimpleCoverSheet.Designer.Services;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet.Designer
{
    /// <summary>
    /// The designer host of a cover sheet: holds the designer services, loads the sheet through
    /// CDefaultDesignerLoader and keeps a designer for each component it contains.
    /// </summary>
    public class CDefaultDesignerHost : IDesignerHost, IDesignerLoaderHost, IServiceContainer
    {
        /// <summary>
        /// Backs the IServiceContainer members; every service lookup, including those made through
        /// component sites, ends here.
        /// </summary>
        private readonly CDefaultServiceContainer m_scServices = new CDefaultServiceContainer();
        private readonly CDesignComponentContainer m_Container;
        private readonly Dictionary<IComponent, IDesigner> m_dicDesigners = new Dictionary<IComponent, IDesigner>();
        /// <summary>
        /// Open transactions, innermost on top; its count drives InTransaction and the "last
        /// transaction" flag of the close events.
        /// </summary>
        private readonly Stack<DesignerTransaction> m_stkTransactions = new Stack<DesignerTransaction>();
        private readonly CComponentChangeService m_svcComponentChange = new CComponentChangeService();
        private IComponent m_RootComponent;
        /// <summary>
        /// Set before the loader runs and cleared in EndLoad; while set, CreateDesigner calls
        /// InitializeExistingComponent on each new designer.
        /// </summary>
        private bool m_bLoading;
        private bool m_bDesignMode = true;

        public CDefaultDesignerHost(CCoversheet coversheet) : this(coversheet, false)
        {
        }

        /// <param name="templateInit">The sheet comes from a template; its items are loaded as
        /// existing components like those of a saved sheet.</param>
        public CDefaultDesignerHost(CCoversheet coversheet, bool templateInit)
        {
            // Created before the services are registered because the IContainer service hands out
            // this instance.
            m_Container = new CDesignComponentContainer(this);

            AddService(typeof(IDesignerHost), this);
            AddService(typeof(IDesignerLoaderHost), this);
            AddService(typeof(IServiceContainer), this);
            AddService(typeof(IContainer), m_Container);
            AddService(typeof(IComponentChangeService), m_svcComponentChange);
            AddService(typeof(ISelectionService), new CSelectionService(this));
            AddService(typeof(INameCreationService), new CNameCreationService(this));
            AddService(typeof(IDictionaryService), new CDictionaryService());
            AddService(typeof(IDesignerSerializationService), new CDesignerSerializationService(this));
            AddService(typeof(IMenuCommandService), new CMenuCommandService(this));
            AddService(typeof(CParentFormMenuSupplierService), new CParentFormMenuSupplierService());
            AddService(typeof(IDataSourceProviderService), new CDataSourceProviderService(this));
            AddService(typeof(CIterationNumberingService), new CIterationNumberingService());
            AddService(typeof(IToolboxService), new CToolboxService(this));
            // DesignerActionService is not registered: its constructor throws on Mono, and the
            // menu service and designers fall back to the designers' ActionLists.

            m_bLoading = true;
            // The services above must be in place first, since the loader and the components'
            // designers look them up while the sheet is built.
            new CDefaultDesignerLoader(coversheet).BeginLoad(this);

            // The overlay reads the root component, so it comes after the load.
            AddService(typeof(ISelectionUIOverlayService), new CSelectionUIOverlay(this));
        }

        /// <summary>Design mode of the components' sites; off in User mode.</summary>
        public bool DesignMode
        {
            get { return m_bDesignMode; }
            // Read by CComponentSite.DesignMode on every call, so a change applies at once to all
            // sited components.
            set { m_bDesignMode = value; }
        }

        public void FireTransactionClosing(bool commit)
        {
            // The outermost transaction is still on the stack at this point, so a count of one
            // means it is the one closing.
            if (TransactionClosing != null)
                TransactionClosing(this, new DesignerTransactionCloseEventArgs(commit, m_stkTransactions.Count == 1));
        }

        public void FireTransactionClosed(bool commit)
        {
            // Taken before the pop; after it, the outermost transaction would show a count of
            // zero.
            bool last = m_stkTransactions.Count == 1;
            if (m_stkTransactions.Count > 0)
                m_stkTransactions.Pop();
            if (TransactionClosed != null)
                TransactionClosed(this, new DesignerTransactionCloseEventArgs(commit, last));
        }

        /// <summary>Gives the new component its designer; called by the container.</summary>
        internal void CreateDesigner(IComponent component)
        {
            IDesigner designer = null;
            // The first component added becomes the root and keeps a null designer, so the method
            // returns before storing or initializing anything for it.
            if (m_RootComponent == null)
                m_RootComponent = component;
            else
                designer = TypeDescriptor.CreateDesigner(component, typeof(IDesigner));
            if (designer == null)
                return;
            // The indexer replaces any designer already stored for the same component.
            m_dicDesigners[component] = designer;
            // Mono's ControlDesigner.Initialize sets the control's Text to its name; a field's
            // Text is its saved caption, so it is kept.
            System.Windows.Forms.Control control = component as System.Windows.Forms.Control;
            string text = control != null ? control.Text : null;
            designer.Initialize(component);
            if (control != null && control.Text != text)
                control.Text = text;
            IComponentInitializer initializer = designer as IComponentInitializer;
            // Only during a load: components added later are new ones and get no
            // existing-component initialization.
            if (initializer != null && m_bLoading)
                initializer.InitializeExistingComponent(null);
        }

        /// <summary>Drops the designer and the selection of a component leaving the container.</summary>
        internal void ReleaseComponent(IComponent component)
        {
            IDesigner designer;
            // A component without a designer, such as the root, skips the dispose and still leaves
            // the selection.
            if (m_dicDesigners.TryGetValue(component, out designer))
            {
                m_dicDesigners.Remove(component);
                designer.Dispose();
            }
            CSelectionService selection = GetService(typeof(ISelectionService)) as CSelectionService;
            if (selection != null)
                selection.Remove(component);
            // Once the root leaves, the next component added becomes the new root in
            // CreateDesigner.
            if (component == m_RootComponent)
                m_RootComponent = null;
        }

        internal CComponentChangeService ComponentChangeService
        {
            get { return m_svcComponentChange; }
        }

        #region IDesignerHost
        public bool Loading
        {
            get { return m_bLoading; }
        }

        public bool InTransaction
        {
            get { return m_stkTransactions.Count > 0; }
        }

        public IContainer Container
        {
            get { return m_Container; }
        }

        public IComponent RootComponent
        {
            get { return m_RootComponent; }
        }

        public string RootComponentClassName
        {
            get { return m_RootComponent == null ? null : m_RootComponent.GetType().FullName; }
        }

        public string TransactionDescription
        {
            get { return m_stkTransactions.Count > 0 ? m_stkTransactions.Peek().Description : null; }
        }

        public event EventHandler Activated;
        public event EventHandler Deactivated { add { } remove { } }
        public event EventHandler LoadComplete;
        public event DesignerTransactionCloseEventHandler TransactionClosed;
        public event DesignerTransactionCloseEventHandler TransactionClosing;
        public event EventHandler TransactionOpened;
        public event EventHandler TransactionOpening;

        public void Activate()
        {
            if (Activated != null)
                Activated(this, EventArgs.Empty);
        }

        public IComponent CreateComponent(Type componentClass)
        {
            return CreateComponent(componentClass, null);
        }

        public IComponent CreateComponent(Type componentClass, string name)
        {
            // Activator.CreateInstance below needs a public parameterless constructor; a type
            // without one throws there.
            if (componentClass == null || !typeof(IComponent).IsAssignableFrom(componentClass))
                throw new ArgumentException(Localizer.CDefaultDesignerHost_SpecifiedTypeIsNotIComponent);

            IComponent component = (IComponent)Activator.CreateInstance(componentClass);
            // The container picks a name when name is null or empty and throws when it is already
            // taken.
            m_Container.Add(component, name);
            return component;
        }

        public DesignerTransaction CreateTransaction()
        {
            return CreateTransaction(null);
        }

        public DesignerTransaction CreateTransaction(string description)
        {
            // Opening is raised before the push and Opened after it, so Opening handlers still see
            // the previous InTransaction and description.
            if (TransactionOpening != null)
                TransactionOpening(this, EventArgs.Empty);
            DesignerTransaction transaction = description == null
                ? new CDefaultDesignerTransaction(this)
                : new CDefaultDesignerTransaction(this, description);
            m_stkTransactions.Push(transaction);
            if (TransactionOpened != null)
                TransactionOpened(this, EventArgs.Empty);
            return transaction;
        }

        /// <summary>Removes and disposes a component; one that has already gone is left alone.</summary>
        public void DestroyComponent(IComponent component)
        {
            // Components sited in another container, or already removed and left without a site,
            // are ignored without an error.
            if (component == null || component.Site == null || component.Site.Container != m_Container)
                return;

            // Wrapping the steps in one transaction lets listeners treat the removal as a single
            // change; the transaction is committed before it is disposed.
            using (DesignerTransaction transaction = CreateTransaction())
            {
                m_svcComponentChange.OnComponentRemoving(component);
                // Remove calls ReleaseComponent, so the designer is disposed and the selection
                // updated between the removing and removed events.
                m_Container.Remove(component);
                m_svcComponentChange.OnComponentRemoved(component);
                component.Dispose();
                transaction.Commit();
            }
        }

        public IDesigner GetDesigner(IComponent component)
        {
            IDesigner designer = null;
            if (component != null)
                m_dicDesigners.TryGetValue(component, out designer);
            return designer;
        }

        /// <summary>
        /// Type.GetType finds a name without an assembly only in the calling assembly and the core
        /// library; the loop then tries each loaded assembly in turn, the first match wins, and
        /// null comes back when none has it.
        /// </summary>
        public Type GetType(string typeName)
        {
            Type type = Type.GetType(typeName);
            if (type == null)
            {
                foreach (System.Reflection.Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
                {
                    type = assembly.GetType(typeName);
                    if (type != null)
                        break;
                }
            }
            return type;
        }
        #endregion

        #region IDesignerLoaderHost
        public void EndLoad(string baseClassName, bool successful, ICollection errorCollection)
        {
            // Cleared before LoadComplete so handlers already see Loading as false, and components
            // they add get no existing-component initialization.
            m_bLoading = false;
            if (LoadComplete != null)
                LoadComplete(this, EventArgs.Empty);
            Activate();
        }

        public void Reload()
        {
        }
        #endregion

        #region IServiceContainer
        public void AddService(Type serviceType, object serviceInstance)
        {
            m_scServices.AddService(serviceType, serviceInstance);
        }

        public void AddService(Type serviceType, object serviceInstance, bool promote)
        {
            m_scServices.AddService(serviceType, serviceInstance, promote);
        }

        public void AddService(Type serviceType, ServiceCreatorCallback callback)
        {
            m_scServices.AddService(serviceType, callback);
        }

        public void AddService(Type serviceType, ServiceCreatorCallback callback, bool promote)
        {
            m_scServices.AddService(serviceType, callback, promote);
        }

        public void RemoveService(Type serviceType)
        {
            m_scServices.RemoveService(serviceType);
        }

        public void RemoveService(Type serviceType, bool promote)
        {
            m_scServices.RemoveService(serviceType, promote);
        }

        public object GetService(Type serviceType)
        {
            return m_scServices.GetService(serviceType);
        }
        #endregion
    }

    /// <summary>The site of a component in the designer host.</summary>
    public class CComponentSite : ISite
    {
        /// <summary>
        /// Everything the site returns other than itself comes through this host: the container,
        /// the design mode and the services.
        /// </summary>
        private readonly IDesignerHost m_Host;
        private readonly IComponent m_Component;
        private string m_sName;

        public CComponentSite(IDesignerHost host, IComponent component)
        {
            m_Host = host;
            m_Component = component;
        }

        public IComponent Component
        {
            get { return m_Component; }
        }

        public IContainer Container
        {
            get { return m_Host.Container; }
        }

        public bool DesignMode
        {
            get
            {
                CDefaultDesignerHost host = m_Host as CDefaultDesignerHost;
                // A site on a host of another type always reports design mode.
                return host == null || host.DesignMode;
            }
        }

        /// <summary>The component's name; a rename is checked by the name service and announced.</summary>
        public string Name
        {
            get { return m_sName; }
            set
            {
                if (m_sName == value)
                    return;
                // The first assignment, made by CreateSite when the container adds the component,
                // skips the name service; the container has already checked that name against the
                // others.
                if (m_sName != null)
                {
                    INameCreationService names = m_Host.GetService(typeof(INameCreationService)) as INameCreationService;
                    // ValidateName throws for a name the service rejects, leaving the old name in
                    // place.
                    if (names != null)
                        names.ValidateName(value);
                }
                string oldName = m_sName;
                m_sName = value;
                System.Windows.Forms.Control control = m_Component as System.Windows.Forms.Control;
                // The customized control is handled before the plain Control branch so its own
                // type's Name setter receives the value.
                if (m_Component is SimpleCoversheet.Controls.CCustomizedUserControl)
                    ((SimpleCoversheet.Controls.CCustomizedUserControl)m_Component).Name = value;
                else if (control != null)
                    control.Name = value;
                CComponentChangeService changes = m_Host.GetService(typeof(IComponentChangeService)) as CComponentChangeService;
                // No rename event on the first naming, since there is no old name to report.
                if (oldName != null && changes != null)
                    changes.OnComponentRename(m_Component, oldName, value);
            }
        }

        public object GetService(Type serviceType)
        {
            // Sites ask for ISite to reach themselves; every other type goes to the host's
            // services.
            if (serviceType == typeof(ISite))
                return this;
            return m_Host.GetService(serviceType);
        }
    }

    /// <summary>The container of the designed components; names each one and gives it a designer.</summary>
    public class CDesignComponentContainer : Container
    {
        private readonly CDefaultDesignerHost m_Host;

        public CDesignComponentContainer(CDefaultDesignerHost host)
        {
            m_Host = host;
        }

        /// <summary>
        /// Uses the container's lookup of components by site name.
        /// </summary>
        public bool ContainsName(string name)
        {
            return Components[name] != null;
        }

        public override void Add(IComponent component, string name)
        {
            if (component == null)
                return;
            // Adding a component that is already contained does nothing: no name check, no events,
            // no new designer.
            foreach (IComponent contained in Components)
                if (contained == component)
                    return;
            // A site handed out before the add (loader, paste) only names this container.
            if (component.Site != null && component.Site.Container == this)
                component.Site = null;

            // A name is created for an empty one, while a name that is given must be unused or the
            // add throws before any event is raised.
            if (string.IsNullOrEmpty(name))
            {
                INameCreationService names = m_Host.GetService(typeof(INameCreationService)) as INameCreationService;
                name = names.CreateName(this, component.GetType());
            }
            else if (ContainsName(name))
            {
                throw new ArgumentException(String.Format(Localizer.CDesignComponentContainer_ComponentNameAlreadyExists, name));
            }

            // Order matters: base.Add sites and names the component, the designer is made once the
            // site exists, and Added is raised only after the designer is ready.
            m_Host.ComponentChangeService.OnComponentAdding(component);
            base.Add(component, name);
            m_Host.CreateDesigner(component);
            m_Host.ComponentChangeService.OnComponentAdded(component);
        }

        public override void Remove(IComponent component)
        {
            if (component == null)
                return;
            // The designer and selection are dropped while the component still holds its site.
            m_Host.ReleaseComponent(component);
            base.Remove(component);
        }

        protected override ISite CreateSite(IComponent component, string name)
        {
            // The first Name assignment here skips validation and sends no rename event.
            CComponentSite site = new CComponentSite(m_Host, component);
            site.Name = name;
            return site;
        }
    }
}
