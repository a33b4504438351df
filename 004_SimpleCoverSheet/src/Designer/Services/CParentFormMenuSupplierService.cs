using System;
using System.Windows.Forms;

using System.Collections.Generic;
using System.ComponentModel.Design;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// Provides host designer with the abilitiy to add menu items to the context menus of specific entities.
    /// </summary>
    /// <example>License Context menu to enable user to create new license which will be specific to the data source 
    /// of the particular <see cref="CCoversheetFieldControl"/>.
    ///</example>
    class CParentFormMenuSupplierService
    {
        /// <summary>
        /// Adds a range of new menu items to the existing menu commands.
        /// </summary>
        /// <param name="ID"><see cref="CommandID"/> representing a standard command which is part of context menu.</param>
        /// <param name="items"><see cref="ToolStripMenuItem"/> array to be added to the context menu as the part of specific <see cref="CommandID"/>.</param>
        public void AddRange(CommandID ID, ToolStripMenuItem[] items)
        {
            // Items are grouped by CommandID. Lookup uses CommandID equality, so equal IDs created
            // separately share one list.
            if (ID == null)
            {
                throw new ArgumentNullException("ID");
            }

            if (items == null)
            {
                // The name passed to the exception does not match the parameter name.
                throw new ArgumentNullException("listOfToolStripItems");
            }

            List<ToolStripMenuItem> lstMenuItems = null;
            if(!m_dicGroupsOfItems.TryGetValue(ID, out lstMenuItems))
            {
                lstMenuItems = new List<ToolStripMenuItem>();
                m_dicGroupsOfItems.Add(ID, lstMenuItems);
            }

            // Duplicates are not filtered; the same item can be added to a list twice.
            lstMenuItems.AddRange(items);
        }

        /// <summary>
        /// Adds a menu item to the <see cref="CommandID">Command Id</see> (context menu). 
        /// </summary>
        /// <param name="ID"><see cref="CommandID"/> representing a standard command which is part of context menu.</param>
        /// <param name="item"><see cref="ToolStripMenuItem"/> to be added to the context menu as the part of specific <see cref="CommandID"/>.</param>
        public void Add(CommandID ID, ToolStripMenuItem item)
        {
            if (ID == null)
            {
                throw new ArgumentNullException("ID");
            }

            if (item == null)
            {
                throw new ArgumentNullException("toolStripItem");
            }

            List<ToolStripMenuItem> lstMenuItems = null;
            if (!m_dicGroupsOfItems.TryGetValue(ID, out lstMenuItems))
            {
                lstMenuItems = new List<ToolStripMenuItem>();
                m_dicGroupsOfItems.Add(ID, lstMenuItems);
            }

            lstMenuItems.Add(item);
        }

        /// <summary>
        /// Removes all menu items previosly added to the context menu designated by the <paramref name="ID"/>.
        /// </summary>
        /// <param name="ID"><see cref="CommandID">Id</see> of the context menu to remove all the menu items from.</param>
        /// <returns>true, if operation completed successsfully; otherwise, false.</returns>
        public bool Remove(CommandID ID)
        {
            // Returns false when no list exists for the ID.
            return m_dicGroupsOfItems.Remove(ID);
        }

        /// <summary>
        /// Removes a particular menu item from the context menu designated by the <paramref name="ID"/>.
        /// </summary>
        /// <param name="ID"><see cref="CommandID">Id</see> of the context menu to remove a particular menu item from.</param>
        /// <param name="item"><see cref="ToolStripMenuItem"/> to be removed. If the specified item is not a member of the designated
        /// <see cref="CommandID">Id</see>'s list of menu items, this method has no effect.</param>
        /// <returns>true, if item is successfully removed; otherwise, false. This method also returns false if item is not found in the
        /// designated <see cref="CommandID">Id</see>'s list of menu items.</returns>
        public bool Remove(CommandID ID, ToolStripMenuItem item)
        {
            List<ToolStripMenuItem> lstMenuItems = null;
            // List.Remove removes only the first match, so an item that was added twice leaves one
            // copy behind.
            return m_dicGroupsOfItems.TryGetValue(ID, out lstMenuItems) && lstMenuItems.Remove(item);
        }

        /// <summary>
        /// Removes a particular menu item from any context menu designated by the <paramref name="item"/>.
        /// </summary>
        /// <param name="item"><see cref="ToolStripMenuItem"/> to be removed. If the specified item is not a member of any context menu's
        /// list of menu items, this method has no effect.</param>
        /// <returns>true, if item is successfully removed; otherwise, false. This method also returns false if item is not the part of any
        /// context menu's list of menu items.</returns>
        public bool Remove(ToolStripMenuItem item)
        {
            bool bRetVal = false;
            // Remove(id, item) does not change the key set, so enumerating the keys here is
            // allowed.
            foreach (CommandID id in m_dicGroupsOfItems.Keys)
            {
                // Non-short-circuit OR, so every list is visited even after a match.
                bRetVal |= Remove(id, item);
            }
            return bRetVal;
        }

        /// <summary>
        /// Clears all the context menus supplied.
        /// </summary>
        public void Clear()
        {
            m_dicGroupsOfItems.Clear();
        }

        /// <summary>
        /// Gets all the <see cref="ToolStripMenuItem">tool strip menu items</see> previously added to the designated <paramref name="ID">contenxt menu Id</paramref>.
        /// </summary>
        /// <param name="ID">(I) Command Id of the context menu to get the <see cref="ToolStripMenuItem">tool strip menu items</see> from.</param>
        /// <returns>An array of <see cref="ToolStripMenuItem">tool strip menu items</see> included as part of specific <paramref name="ID">context menu Id</paramref>.</returns>
        public ToolStripMenuItem[] GetMenuItemsForCommandID(CommandID ID)
        {
            if (ID == null)
            {
                throw new ArgumentNullException("ID");
            }

            List<ToolStripMenuItem> lstMenuItems = new List<ToolStripMenuItem>();

            // The empty list created above is replaced by TryGetValue, so a missing ID gives an
            // empty array instead of null.
            if (!m_dicGroupsOfItems.TryGetValue(ID, out lstMenuItems))
            {
                return new ToolStripMenuItem[0];
            }

            return lstMenuItems.ToArray();
        }

        /// <summary>
        /// Gets the value associated with the specified key. If value is not found, out parameter <paramref name="items"/> 
        /// will be initialized with the default value of the value's type.
        /// </summary>
        /// <param name="ID"><see cref="CommandID">Id</see> of the value to get.</param>
        /// <param name="items"><see cref="ToolStripMenuItem"/> associated with the designated <paramref name="ID"/>, if the key is found;
        /// otherwise, the default value for the type of the value parameter.</param>
        /// <returns>true if the <see cref="CommandID">Command Id</see> contains an element with the specified <paramref name="ID"/>; otherwise, false.</returns>
        public bool TryGetValue(CommandID ID, out ToolStripMenuItem[] items) 
        { 
            List<ToolStripMenuItem> lstMenuItems = null;

            // Non-short-circuit AND: the null check runs even when the key is missing, and it is
            // false then because lstMenuItems is null.
            bool hasValue = m_dicGroupsOfItems.TryGetValue(ID, out lstMenuItems) & lstMenuItems != null;

            if (hasValue)
            {
                // Returns a copy, so later changes to the group do not change arrays already
                // handed out.
                items = lstMenuItems.ToArray();

                return hasValue; 
            }

            // A missing ID gives null here, unlike GetMenuItemsForCommandID, which gives an empty
            // array.
            items = null;

            return hasValue;
        }

        #region Private Members
        private Dictionary<CommandID, List<ToolStripMenuItem>> m_dicGroupsOfItems = new Dictionary<CommandID, List<ToolStripMenuItem>>();
        #endregion
    }
}
