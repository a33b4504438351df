/*
 * Mirrors a toolbox service as a scrolling panel: a bold label for each non-empty category,
 * followed by one flat toggle button per item, with the item kept in the button's Tag. The service
 * holds the armed item, and the buttons only reflect it. A click, SetSelectedToolboxItem and
 * ToolboxItemUsed each change the service first. ShowSelection then repaints all buttons from the
 * service's answer, and ItemSelectionChanged fires. InitializeToolboxservice must run first; until
 * then both public methods return without doing anything.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;

namespace SimpleCoversheet.Controls.Toolbox
{
    public delegate void ItemSelectionChangedHandler(object sender, EventArgs e);

    /// <summary>
    /// The toolbox beside the design surface: a tab for each category of the toolbox service,
    /// holding its items. Clicking an item arms it in the service (clicking it again disarms it);
    /// ToolboxItemUsed disarms it after the item was drawn.
    /// </summary>
    public class ToolBox : Panel
    {
        private IToolboxService m_svcToolbox;
        /// <summary>
        /// Only the item buttons, not the labels, so ShowSelection can walk them without type
        /// checks.
        /// </summary>
        private readonly List<CheckBox> m_lstItemButtons = new List<CheckBox>();
        /// <summary>
        /// True while ShowSelection sets Checked itself, so the CheckedChanged those writes raise
        /// are not taken as clicks.
        /// </summary>
        private bool m_bUpdating;

        public event ItemSelectionChangedHandler ItemSelectionChanged;

        public bool AllowSwappingByDragDrop { get; set; }
        public int InitialScrollDelay { get; set; }
        public Color ItemBackgroundColor { get; set; }
        public Color ItemBorderColor { get; set; }
        public int ItemHeight { get; set; } = 20;
        public Color ItemHoverColor { get; set; }
        public Color ItemHoverTextColor { get; set; }
        public Color ItemNormalColor { get; set; } = SystemColors.Control;
        public Color ItemNormalTextColor { get; set; } = SystemColors.ControlText;
        public Color ItemSelectedColor { get; set; } = Color.White;
        public Color ItemSelectedTextColor { get; set; } = SystemColors.ControlText;
        public int ItemSpacing { get; set; } = 2;
        public Size LargeItemSize { get; set; }
        public int LayoutDelay { get; set; }
        public int ScrollDelay { get; set; }
        public bool SelectAllTextWhileRenaming { get; set; }
        public int SelectedTabIndex { get; set; }
        public bool ShowOnlyOneItemPerRow { get; set; }
        public Size SmallItemSize { get; set; }
        public int TabHeight { get; set; } = 18;
        public Color TabHoverTextColor { get; set; }
        public Color TabNormalTextColor { get; set; } = SystemColors.ControlText;
        public Color TabSelectedTextColor { get; set; }
        public int TabSpacing { get; set; } = 1;
        public bool UseItemColorInRename { get; set; }

        /// <summary>Fills the toolbox from the service's categories and items.</summary>
        public void InitializeToolboxservice(IToolboxService service)
        {
            m_svcToolbox = service;
            SuspendLayout();
            // Both lists are cleared, so calling this again rebuilds the panel rather than adding
            // a second copy.
            Controls.Clear();
            m_lstItemButtons.Clear();
            AutoScroll = true;
            int top = 0;
            foreach (string category in service.CategoryNames)
            {
                ToolboxItemCollection items = service.GetToolboxItems(category);
                // A category with no items gets no label.
                if (items.Count == 0)
                    continue;
                Label tab = new Label();
                tab.Text = category;
                tab.Font = new Font(Font, FontStyle.Bold);
                // Label colours are set once here, so changing the tab colour properties later
                // needs another call to this method.
                tab.ForeColor = TabNormalTextColor;
                tab.BackColor = SystemColors.ControlDark;
                // Controls are stacked by hand from top. With the defaults (TabHeight 18,
                // TabSpacing 1, ItemHeight 20, ItemSpacing 2), the label sits at 0 and two items
                // at 19 and 41. The next label then lands at 63.
                tab.SetBounds(0, top, Width, TabHeight);
                tab.Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right;
                Controls.Add(tab);
                top += TabHeight + TabSpacing;
                foreach (ToolboxItem item in items)
                {
                    CheckBox button = new CheckBox();
                    button.Appearance = Appearance.Button;
                    button.FlatStyle = FlatStyle.Flat;
                    button.FlatAppearance.BorderSize = 0;
                    button.TextAlign = ContentAlignment.MiddleLeft;
                    button.ImageAlign = ContentAlignment.MiddleLeft;
                    button.TextImageRelation = TextImageRelation.ImageBeforeText;
                    button.Text = item.DisplayName;
                    button.Image = item.Bitmap;
                    // ShowSelection finds the armed button by comparing this reference with the
                    // service's selected item.
                    button.Tag = item;
                    button.SetBounds(0, top, Width, ItemHeight);
                    button.Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right;
                    button.CheckedChanged += new EventHandler(ItemButton_CheckedChanged);
                    Controls.Add(button);
                    m_lstItemButtons.Add(button);
                    top += ItemHeight + ItemSpacing;
                }
            }
            ResumeLayout();
            // Checks the button of whatever the service already has armed.
            ShowSelection();
        }

        /// <summary>Arms the item (null disarms) and tells the listeners.</summary>
        public void SetSelectedToolboxItem(ToolboxItem item)
        {
            if (m_svcToolbox == null)
                return;
            // Null reaches the service as well, which disarms the current item.
            m_svcToolbox.SetSelectedToolboxItem(item);
            ShowSelection();
            OnItemSelectionChanged(EventArgs.Empty);
        }

        /// <summary>The armed item was drawn: the toolbox goes back to the pointer.</summary>
        public void ToolboxItemUsed()
        {
            if (m_svcToolbox == null)
                return;
            // The service clears its armed item; ShowSelection then unchecks every button.
            m_svcToolbox.SelectedToolboxItemUsed();
            ShowSelection();
            OnItemSelectionChanged(EventArgs.Empty);
        }

        protected virtual void OnItemSelectionChanged(EventArgs e)
        {
            ItemSelectionChanged?.Invoke(this, e);
        }

        private void ShowSelection()
        {
            // Without a service nothing is armed, so every button is shown unchecked.
            ToolboxItem selected = m_svcToolbox == null ? null : m_svcToolbox.GetSelectedToolboxItem();
            m_bUpdating = true;
            try
            {
                foreach (CheckBox button in m_lstItemButtons)
                {
                    // The null test keeps every button unchecked when nothing is armed.
                    button.Checked = button.Tag == selected && selected != null;
                    // Colours are reapplied on every pass, so new item colour values show at the
                    // next selection change.
                    button.BackColor = button.Checked ? ItemSelectedColor : ItemNormalColor;
                    button.ForeColor = button.Checked ? ItemSelectedTextColor : ItemNormalTextColor;
                }
            }
            finally
            {
                m_bUpdating = false;
            }
        }

        private void ItemButton_CheckedChanged(object sender, EventArgs e)
        {
            // Ignores the changes ShowSelection makes; otherwise each of them would call
            // SetSelectedToolboxItem again.
            if (m_bUpdating)
                return;
            CheckBox button = (CheckBox)sender;
            // Checking a button arms its item, and unchecking it disarms. When another button is
            // already armed, ShowSelection then unchecks it, so at most one stays checked.
            SetSelectedToolboxItem(button.Checked ? (ToolboxItem)button.Tag : null);
        }
    }
}
