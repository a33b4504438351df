using SimpleCoverSheet.Designer.Services;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Windows.Forms;

namespace SimpleCoverSheet
{
    /// <summary>
    /// Represents a group of menu items.
    /// </summary>
    internal abstract class CMenuGroup : IDisposable
    {
        /// <summary>
        /// Maps each toolbar item to its bound command. The value is null when no command was
        /// found, and those items are shown or hidden directly.
        /// </summary>
        private Dictionary<ToolStripItem, MenuCommand> m_dicToolstripItems = new Dictionary<ToolStripItem, MenuCommand>();
        /// <summary>
        /// Context-menu copies placed into the designer's context menus, each mapped to the command
        /// it invokes.
        /// </summary>
        private Dictionary<ToolStripMenuItem, MenuCommand> m_dicContextMenuItems = new Dictionary<ToolStripMenuItem, MenuCommand>();
        private List<MenuCommand> m_lstCommands = new List<MenuCommand>();
        private Form m_frmHostingForm;
        private IDesignerHost m_Host;
        private IMenuCommandService m_svcMenuCommandService;
        private CParentFormMenuSupplierService m_svcMenuSupplierService;
        private bool m_bDisposed;

        private bool m_bVisible;

        /// <summary>
        /// CreateGroup runs before m_Host is set, so no command lookup succeeds yet and every item
        /// is added unbound. Binding happens when DesignerHost is assigned.
        /// </summary>
        public CMenuGroup(Form hostingForm)
        {
            m_frmHostingForm = hostingForm;
            CreateGroup();
            SetVisibility(false);
        }

        internal abstract void CreateGroup();

        /// <summary>
        /// Gets the form that hosts the items added to this group.
        /// </summary>
        protected internal Form HostingForm
        {
            get{return m_frmHostingForm;}
        }

        /// <summary>
        /// Resolved lazily from the host and cached. It stays null while no host is set, and the
        /// cache is cleared on a host change.
        /// </summary>
        private CParentFormMenuSupplierService MenuSupplierService
        {
            get
            {
                if(m_svcMenuSupplierService == null)
                {
                    if(m_Host != null)
                    {
                        m_svcMenuSupplierService = m_Host.GetService(typeof(CParentFormMenuSupplierService)) 
                            as CParentFormMenuSupplierService;
                    }
                }
                return m_svcMenuSupplierService;
            }
        }

        private IMenuCommandService MenuCommandService
        {
            get
            {
                if(m_svcMenuCommandService == null)
                {
                    if(m_Host != null)
                    {
                        m_svcMenuCommandService = 
                            m_Host.GetService(typeof(IMenuCommandService)) as IMenuCommandService;
                    }
                }
                return m_svcMenuCommandService;
            }
        }

        internal bool Visible
        {
            get {return m_bVisible;}
            set
            {
                if(m_bVisible != value)
                {
                    // SetVisibility records the new state itself, so the guard only skips
                    // redundant passes over the items.
                    this.SetVisibility(value);
                }
            }
        }

        internal IDesignerHost DesignerHost
        {
            get
            {
                return m_Host;
            }
            set
            {
                // On a host change, everything tied to the old host is detached, then the group is
                // rebuilt against the new host so commands resolve from the new services.
                if (m_Host != value)
                {
                    if (m_Host != null)
                    {
                        // Get the host's MenuSupplierService to remove any context menu items
                        CParentFormMenuSupplierService service =
                            m_Host.GetService(typeof(CParentFormMenuSupplierService)) as CParentFormMenuSupplierService;
                        if (service != null)
                        {
                            // Remove Context Menu items
                            foreach (ToolStripMenuItem m in m_dicContextMenuItems.Keys)
                            {
                                // Disabled before removal so a menu that is still open cannot
                                // invoke a command from the old host.
                                m.Enabled = false;
                                service.Remove(m);
                            }
                        }

                        // Must run while the dictionaries still exist, since SetVisibility and
                        // UntireEvents walk them before they are nulled.
                        Visible = false;
                        UntireEvents();
                        m_lstCommands = null;
                        m_dicToolstripItems = null;
                        m_dicContextMenuItems = null;
                        m_svcMenuCommandService = null;
                        m_svcMenuSupplierService = null;
                    }

                    m_Host = value;
                    if (value != null)
                    {
                        // Fresh collections are created before CreateGroup so it can add items
                        // again. Without a new host they stay null, and a later AddMenuItem would
                        // fail.
                        m_dicToolstripItems = new Dictionary<ToolStripItem, MenuCommand>();
                        m_lstCommands = new List<MenuCommand>();
                        m_dicContextMenuItems = new Dictionary<ToolStripMenuItem,MenuCommand>();

                        CreateGroup();
                        SetVisibility(false);
                    }
                }
            }
        }

        /// <summary>
        /// Adds a menu item to this group.
        /// </summary>
        /// <param name="item">The item to add.</param>
        /// <param name="commandId">The ID of the command, or null.
        /// If an ID is specified and a command is found in the message
        /// service with that ID, then the command is bound to
        /// the new menu item.  Later, when the command becomes unavailable
        /// the menu item is disabled, and when the command goes back into
        /// service, the menu item is re-enabled.
        /// </param>
        /// <param name="associatedCommandGroups">The command groups whose context menus
        /// receive a copy of the item, or null.</param>
        protected internal void AddMenuItem(ToolStripItem item, CommandID commandId, CommandID[] associatedCommandGroups)
        {
            MenuCommand command = null;
            if (commandId != null && this.MenuCommandService != null)
            {
                command = this.MenuCommandService.FindCommand(commandId);
                if (command != null)
                {
                    // The click is wired only when a command is bound; unbound items are left to
                    // whoever created them.
                    item.Click += new EventHandler(this.MenuItem_Click);
                    if (associatedCommandGroups != null)
                    {
                        ToolStripMenuItem contextMenuItem = new ToolStripMenuItem();
                        contextMenuItem.Text = item.Text;
                        contextMenuItem.Image = item.Image;
                        contextMenuItem.ImageTransparentColor = item.ImageTransparentColor;
                        contextMenuItem.Click += new EventHandler(this.ContextMenuItem_Click);
                        // Subscribed here for the context copy and again below for the toolbar
                        // item, so one command may raise CommandChanged to this group more than
                        // once.
                        command.CommandChanged += new EventHandler(this.CommandChanged);
                        this.m_dicContextMenuItems.Add(contextMenuItem, command);
                        if (this.MenuSupplierService != null)
                        {
                            for (int i = 0; i < associatedCommandGroups.Length; i++)
                            {
                                CommandID groupToAssociate = associatedCommandGroups[i];
                                this.MenuSupplierService.Add(groupToAssociate, contextMenuItem);
                            }
                        }
                    }
                }
            }
            // Adding the same item twice throws, because the dictionary keys must be unique.
            this.m_dicToolstripItems.Add(item, command);
            if (command != null)
            {
                command.CommandChanged += new EventHandler(this.CommandChanged);
                this.m_lstCommands.Add(command);
            }
        }

        /// <summary>
        /// Retrieves the menu items associated with the specified command ID.
        /// </summary>
        /// <param name="commandID">The command ID to search for.</param>
        /// <returns>An array of <see cref="ToolStripItem"/>, where each member is associated with
        /// the specified <see cref="CommandID"/>.</returns>
        private ToolStripItem[] GetCommandItems(CommandID commandID)
        {
            List<ToolStripItem> commandItems = new List<ToolStripItem>();
            foreach (KeyValuePair<ToolStripItem, MenuCommand> item in m_dicToolstripItems)
            {
                // Matching is by numeric ID only, not the command group Guid, so commands from
                // different groups that share an ID update each other's items.
                if (item.Value != null && item.Value.CommandID.ID == commandID.ID)
                {
                    commandItems.Add(item.Key);
                }
            }
            return commandItems.ToArray();	
        }

        /// <summary>
        /// Detaches the handlers added in AddMenuItem. Removing a handler that was never attached
        /// does nothing, so a repeat call is harmless, but the collections must not be null.
        /// </summary>
        private void UntireEvents()
		{
			foreach(KeyValuePair<ToolStripItem, MenuCommand> item in m_dicToolstripItems)
			{
				if(item.Value != null)
				{
                    item.Key.Click -= new EventHandler(MenuItem_Click);
                }
            }
			foreach(KeyValuePair<ToolStripMenuItem, MenuCommand> contextMenuItem in m_dicContextMenuItems)
			{
				if(contextMenuItem.Value != null)
				{
					contextMenuItem.Key.Click -= new EventHandler(ContextMenuItem_Click);
					contextMenuItem.Value.CommandChanged -= new EventHandler(CommandChanged);
				}
			}
            for (int i = 0; i < m_lstCommands.Count;i++ )
            {
                // Removes one subscription for each recorded entry, which balances the
                // toolbar-item subscriptions added in AddMenuItem.
                m_lstCommands[i].CommandChanged -= new EventHandler(CommandChanged);
            }
        }

        #region Events

        private void ContextMenuItem_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem m = sender as ToolStripMenuItem;
            if (m != null)
            {
                MenuCommand value = null;
                if (m_dicContextMenuItems.TryGetValue(m, out value))
                {
                    value.Invoke(e);
                }
            }
        }

        /// <summary>
        /// Event handler for menu item Click event:
        /// Executes the associated MenuCommand.
        /// </summary>
        /// <param name="sender">Object invoking Click event.</param>
        /// <param name="e">Event arguments.</param>
        private void MenuItem_Click(object sender, EventArgs e)
        {
            ToolStripItem item = sender as ToolStripItem;
            if (item != null)
            {
                MenuCommand value = null;
                if (m_dicToolstripItems.TryGetValue(item, out value))
                {
                    value.Invoke(e);
                }
            }
        }

		/// <summary>
		/// Event handler for CommandChanged event.
        /// This event is fired when the associated <see cref="MenuCommand"/>
        /// changes status (Enabled, Visible, or Supported).
		/// </summary>
		/// <param name="sender">The <see cref="MenuCommand"/> that fired the event.</param>
        /// <param name="e">Event arguments.</param>
		private void CommandChanged(object sender, EventArgs e)
		{
			MenuCommand command = sender as MenuCommand;
			if (command != null)
			{
                // Find all associated items and apply state to them
				ToolStripItem[] menuItems = this.GetCommandItems(command.CommandID);
				for (int i = 0; i < menuItems.Length; i++)
				{
					menuItems[i].Enabled = command.Enabled;
					menuItems[i].Visible = command.Visible;
				}
                // Find all associated context menu items and apply state to them
				foreach(KeyValuePair<ToolStripMenuItem, MenuCommand> contextMenuItem in this.m_dicContextMenuItems)
				{
					if(contextMenuItem.Value == command)
					{
						ToolStripMenuItem item = contextMenuItem.Key;
						item.Enabled = command.Enabled;
						item.Visible = command.Visible;
					}
				}
			}
		}

        #endregion

        /// <summary>
        /// Sets the visibility of the items in this group.
        /// </summary>
        /// <param name="setVisible">
        /// Indicates whether to show or hide the items
        /// in this group.
        /// </param>
        private void SetVisibility(bool setVisible)
        {
            m_bVisible = setVisible;
            foreach (KeyValuePair<ToolStripItem, MenuCommand> item in m_dicToolstripItems)
            {
                try
                {
                    // Command could be null for this group
                    if(item.Value != null)
                    {
                        // Bound items are hidden through their command. Its CommandChanged event
                        // then updates the item's visibility.
                        item.Value.Visible = setVisible;
                    }
                    else // Item may still want to be shown
                    {
                        item.Key.Visible = setVisible;
                    }
                }
                catch{/*Don't care*/}
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            if (!m_bDisposed)
            {
                // Set first so a repeated Dispose never unhooks a second time. Host services and
                // items are not released here.
                m_bDisposed = true;
                if (m_dicToolstripItems != null)
                {
                    UntireEvents();
                }
            }
        }

        #endregion
    }
}
