/*
 * Extends the framework menu command service so the design surface can show a context menu and a
 * verb list for the current selection. Verbs builds a fresh collection on every read: global verbs
 * first, then the primary selection's designer verbs, then the action-list methods that are
 * flagged to show as designer verbs. ShowContextMenu rebuilds its ContextMenuStrip only when the
 * primary selection has changed since the last call. Each rebuild fills the menu in this order:
 * items from CParentFormMenuSupplierService for the command id, a separator, one item per designer
 * verb, then designer action items. Verb items run their verb through the m_dicMenuItemVerb lookup
 * when clicked.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections;

using System.Diagnostics;
using System.Drawing;

using SimpleCoverSheet.Utils;
using SimpleCoverSheet.Designer;
using SimpleCoverSheet.Designer.Services;

namespace SimpleCoverSheet.Designer.Services
{
    public class CMenuCommandService : MenuCommandService
    {
        #region Members

        private ContextMenuStrip m_cmsContextMenu;

        private IDesignerHost m_Host = null;

        private IDictionary<Guid, List<MenuCommand>> m_dicCommandGroups = new Dictionary<Guid, List<MenuCommand>>();

        private IDictionary m_htCommands = null;

        /// <summary>
        /// Maps each menu item to the verb it runs; CreateAndAddLocalVerb adds to it.
        /// </summary>
        private IDictionary m_dicMenuItemVerb = new Hashtable();

        private DesignerVerbCollection m_dvcGlobalVerbs = null;

        /// <summary>
        /// Primary selection from the previous ShowContextMenu call; while it matches the new
        /// selection, the menu built before is shown again rather than rebuilt.
        /// </summary>
        private IComponent lastSelectedComponent;
        #endregion

        #region Ctors

        public CMenuCommandService(IDesignerHost host) : base(host) 
        {
            m_cmsContextMenu = new ContextMenuStrip();
            
            m_Host = host;
        }
        
        #endregion
        
        #region Properties

        public override DesignerVerbCollection Verbs
        {
            get
            {
                DesignerVerbCollection menuVerbs = new DesignerVerbCollection();

                // Add global verbs to the menu first.

                if (m_dvcGlobalVerbs != null && m_dvcGlobalVerbs.Count > 0)
                {
                    menuVerbs.AddRange(m_dvcGlobalVerbs);
                }

                // -----------------------------

                if (m_Host != null)
                {
                    // The selection service is used without a null check, so the host is expected
                    // to supply one.
                    ISelectionService selService = m_Host.GetService(typeof(ISelectionService)) as ISelectionService;

                    IComponent comp = selService.PrimarySelection as IComponent;

                    if (comp != null)
                    {
                        IDesigner designer = m_Host.GetDesigner(comp);

                        //For the component, we get the specific designer to add the verbs

                        if (designer != null && designer.Verbs != null && designer.Verbs.Count > 0)
                        {
                            menuVerbs.AddRange(designer.Verbs);
                        }

                        // Action-list methods are appended after the designer's own verbs, so both
                        // kinds appear in the returned collection.
                        menuVerbs.AddRange(GetComponentDesignerVerbs(designer));
                    }
                } 

                return menuVerbs;
            }
        }  

        #endregion

        #region Methods

        #region Public Methods

        #region Overrides

        public override void AddVerb(DesignerVerb verb)
        {
            base.AddVerb(verb);
        }

        public override void ShowContextMenu(CommandID menuID, int x, int y)
        {
            IDesignerHost designerHost = GetService(typeof(IDesignerHost)) as IDesignerHost;

            ISelectionService selService = GetService(typeof(ISelectionService)) as ISelectionService;
            IComponent newComp = selService.PrimarySelection as IComponent;

            // Rebuilding only on a selection change keeps menu items, and their verb mappings,
            // from being added again each time the same component is right-clicked.
            if (lastSelectedComponent != newComp)
            {
                ResetContextMenu();
                IDesigner tmpDesigner = null;
                // A designer is looked up only for a single selection; with several components
                // selected, tmpDesigner stays null and the separator is removed again further
                // down.
                if (selService.SelectionCount == 1)
                {
                    tmpDesigner = designerHost.GetDesigner(newComp);
                }

                AddCommandIdSpecificItems(menuID);

                // The separator is created up front so it can be taken out again if no verb or
                // action item ends up after it.
                ToolStripSeparator separator1 = new ToolStripSeparator();

                if (m_cmsContextMenu.Items.Count > 0)
                {
                    // Add separator only if there is something in the ContextMenuStrip.
                    m_cmsContextMenu.Items.Add(separator1);
                }

                if (tmpDesigner != null)
                {
                    //Get verbs for the component
                    foreach (DesignerVerb verb in tmpDesigner.Verbs)
                    {
                        CreateAndAddLocalVerb(verb);
                    }

                    //If only one component is selected, make available the component designer actions
                    if (selService.SelectionCount == 1)
                    {
                        //specific for component designer

                        ComponentDesigner mainDesigner = tmpDesigner as ComponentDesigner;

                        if (mainDesigner != null)
                        {
                            if (!AddMenuItemsFromActionsList(mainDesigner))
                            {
                                // The designer's verbs may already have been added here, but the
                                // separator is still removed whenever the action lists add
                                // nothing.
                                m_cmsContextMenu.Items.Remove(separator1);
                            }
                        }
                    }
                }
                else
                {
                    m_cmsContextMenu.Items.Remove(separator1);
                }
            }

            Control c = newComp as Control;
            if (c != null)
            {
                // x and y are screen coordinates, and Show expects coordinates relative to the
                // control, so the control's screen origin is subtracted. For example, a control at
                // screen (100, 50) clicked at (130, 70) shows the menu at (30, 20).
                Point p = c.PointToScreen(new Point(0, 0));
                m_cmsContextMenu.Show(c, new Point((int)x - p.X, (int)y - p.Y));
            }
  
            // This is updated even when the selection is not a Control and no menu was shown.
            lastSelectedComponent = newComp;
        }
        #endregion

        #region Public Overridden Methods

        public IList<MenuCommand> GetCommandsList(CommandID ID)
        {
            List<MenuCommand> lstCommandsList = null;

            // When the guid has no group, a new empty list is returned; it is not stored, so
            // adding to it registers nothing.
            if(!m_dicCommandGroups.TryGetValue(ID.Guid, out lstCommandsList))
            {
                lstCommandsList = new List<MenuCommand>();
            }

            return lstCommandsList;
        }

        #endregion
        #endregion

        #region Private Methods

        private void AddCommandIdSpecificItems(CommandID menuID)
        {
            CParentFormMenuSupplierService parentFormMenuSupplierService = GetService(typeof(CParentFormMenuSupplierService)) as CParentFormMenuSupplierService;

            ToolStripMenuItem[] commandList;
            // Supplied items are added to the menu directly, so the same ToolStripMenuItem
            // instances appear in every menu built for this command id.
            if(parentFormMenuSupplierService != null && 
                parentFormMenuSupplierService.TryGetValue(menuID, out commandList))
            {
                if (commandList != null)
                {
                    ToolStripItem[] menuItemsToAdd = commandList;
                    m_cmsContextMenu.Items.AddRange(menuItemsToAdd);
                }
            }


        }

        private void MenuItemClickHandler(object sender, EventArgs e)
        {
            ToolStripMenuItem mi = sender as ToolStripMenuItem;
            if (mi != null)
            {
                // The lookup is filled by CreateAndAddLocalVerb; an item with no entry yields null
                // and the click does nothing.
                DesignerVerb verb = m_dicMenuItemVerb[mi] as DesignerVerb;
                if (verb != null)
                {
                    // Any exception the verb throws is caught here, so a click never passes it on
                    // to the menu.
                    try
                    {
                        verb.Invoke();
                    }
                    catch
                    {
                    }
                }
            }
        }

        private void ResetContextMenu()
        {
            // A new strip replaces the old one; the old strip is not disposed here, and
            // m_dicMenuItemVerb keeps its earlier entries.
            m_cmsContextMenu = new ContextMenuStrip();
        }

        private void CreateAndAddLocalVerb(DesignerVerb verb)
        {
            if (verb == null)
            {
                throw new ArgumentException("verb");
            }

            // Runs before anything is created, so a duplicate verb throws and no item or mapping
            // is added for it.
            VerifyVerb(verb);

            ToolStripMenuItem menuItem = new ToolStripMenuItem(verb.Text);
            menuItem.Click += new EventHandler(MenuItemClickHandler);

            // Hashtable.Add throws on an existing key, but each call creates a new item, so the
            // key is always new.
            m_dicMenuItemVerb.Add(menuItem, verb);
            m_cmsContextMenu.Items.Add(menuItem);

        }

        private bool AddMenuItemsFromActionsList(ComponentDesigner componentDesigner)
        {
            bool bAddedSmth = false;

            // Note that we may have more than one action collection.
            DesignerActionService das = GetService(typeof(DesignerActionService)) as DesignerActionService;
            // Without the service (Mono has none) the designer's own action lists are used.
            DesignerActionListCollection CompActionLists = das == null ? componentDesigner.ActionLists : das.GetComponentActions(componentDesigner.Component,
                ComponentActionsType.All);

            // The action lists are walked one at a time, and the items in each list are taken in
            // sorted order.
            for (int nIter = 0; nIter < CompActionLists.Count; nIter++)
            {
                foreach (DesignerActionItem actionItem in CompActionLists[nIter].GetSortedActionItems())
                {
                    DesignerActionMethodItem actionMethodItem = actionItem as DesignerActionMethodItem;
                    if (actionMethodItem != null && actionMethodItem.IncludeAsDesignerVerb
                        && m_cmsContextMenu != null)
                    {
                        ToolStripMenuItem item = new ToolStripMenuItem(actionMethodItem.DisplayName);

                        try
                        {
                            // The method is bound by name on the designer instance, so it must
                            // match the EventHandler signature (object, EventArgs); otherwise
                            // CreateDelegate throws, the error is reported below, and no item is
                            // added for that action.
                            EventHandler eh = (EventHandler)System.Delegate.CreateDelegate(typeof(EventHandler), componentDesigner, actionMethodItem.MemberName);
                            item.Click += eh;

                            if (actionMethodItem.Properties != null && actionMethodItem.Properties.Contains("Icon"))
                            {
                                Image theIconImage = actionMethodItem.Properties["Icon"] as Image;
                                item.Image = theIconImage;
                                // The icon's top-left pixel is used as the transparent colour, so
                                // the image's background colour is expected at that corner.
                                item.ImageTransparentColor = new Bitmap(theIconImage).GetPixel(0, 0);
                            }
                            m_cmsContextMenu.Items.Add(item);
                            // Tells the caller whether the separator placed before these items has
                            // anything after it.
                            bAddedSmth = true;
                        }
                        catch (Exception ex)
                        {
                            ExceptionProcessor.Process(new ApplicationException("Error while creating context menu item.", ex)); 
                        }
                    }
                }
            }

            return bAddedSmth;
        }

        private bool IsInGlobalList(string verbText)
        {
            bool bFound = false;
            if (m_dvcGlobalVerbs != null && m_dvcGlobalVerbs.Count > 0)
            {
                foreach (DesignerVerb gv in m_dvcGlobalVerbs)
                {
                    // The third argument makes the match ignore case, so "Edit" and "edit" count
                    // as the same verb.
                    if (string.Compare(gv.Text, verbText, true) == 0)
                    {
                        bFound = true;
                        break;
                    }
                }
            }

            return bFound;
        }

        private void VerifyVerb(DesignerVerb verb)
        {
            if (verb == null)
            {
                throw new ArgumentException("verb");
            }

            // Texts are compared without regard to case against the global verbs and against every
            // verb already mapped to a menu item, so two verbs that differ only by case cannot
            // both appear.
            if (m_dvcGlobalVerbs != null && m_dvcGlobalVerbs.Count > 0)
            {
                foreach (DesignerVerb gv in m_dvcGlobalVerbs)
                {
                    if (string.Compare(gv.Text, verb.Text, true) == 0)
                    {
                        throw new Exception("Cannot add the same verb twice.");
                    }
                }
            }

            if (m_dicMenuItemVerb != null && m_dicMenuItemVerb.Count > 0)
            {
                foreach (DesignerVerb v in m_dicMenuItemVerb.Values)
                {
                    if (string.Compare(v.Text, verb.Text, true) == 0)
                    {
                        throw new Exception("Cannot add the same verb twice.");
                    }
                }
            }
        }

        /// <summary>
        /// Gets designer verbs from the specified designer.
        /// </summary>
        /// <param name="designer">Designer to get designer verbs from.</param>
        /// <returns>The designer's verbs.</returns>
        private DesignerVerbCollection GetComponentDesignerVerbs(IDesigner designer)
        {
            DesignerVerbCollection menuVerbs = new DesignerVerbCollection();

            // Add component-specific verb.
            try
            {
                // If designer is not a ComponentDesigner (or is null), the cast yields null and
                // the next line throws inside this try. The error then goes to ExceptionProcessor,
                // and the verbs collected so far are returned.
                ComponentDesigner compDesigner = designer as ComponentDesigner;

                for (int nIter = 0; nIter < compDesigner.ActionLists.Count; nIter++)
                {
                    foreach (DesignerActionItem actionItem in compDesigner.ActionLists[nIter].GetSortedActionItems())
                    {
                        DesignerActionMethodItem actionMethodItem = actionItem as DesignerActionMethodItem;
                        if (actionMethodItem != null && actionMethodItem.IncludeAsDesignerVerb)
                        {
                            // Each verb's handler is the designer method named by MemberName,
                            // bound the same way as in AddMenuItemsFromActionsList.
                            DesignerVerb compDesignerVerb = new DesignerVerb(actionMethodItem.DisplayName, (EventHandler)System.Delegate.CreateDelegate(typeof(EventHandler), compDesigner, actionMethodItem.MemberName));

                            menuVerbs.Add(compDesignerVerb);
                        }
                    }
                }               
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(Localization.Localizer.Error_UnexpectedErrorOccured, ex));
            }

            return menuVerbs;
        }
     
	    #endregion
        
        #endregion
    }
}
