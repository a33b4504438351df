/*
 * Lays out the designer's work area and keeps its rulers and component tray in step with a
 * designer host. The constructor docks the rulers, the scrolling document panel and the tray, and
 * the sheet panel is handed in through DesignPanel. SetDesignersHost fills the tray from the
 * host's container and subscribes to its change service and to the selection overlay's mouse
 * moves. Scrolling, moving the sheet panel, changing units and mouse moves all end in
 * InvalidateRulers. Each CRuler then works out its zero point again from the sheet panel's
 * position when it repaints.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;

namespace SimpleCoversheet.Controls
{
    /// <summary>
    /// These are flags: Both sets both bits, and VisibleRulers tests each bit on its own.
    /// </summary>
    public enum EVisibleRulers
    {
        None = 0,
        Horizontal = 1,
        Vertical = 2,
        Both = Horizontal | Vertical
    }

    /// <summary>
    /// The design surface: rulers in the sheet's measure units around a scrolling panel that hosts
    /// the sheet, and a tray listing the components that aren't controls (data connections and
    /// sources). Selecting in the tray selects in the designer.
    /// </summary>
    public class CDesignSurfaceControl : UserControl
    {
        /// <summary>
        /// Thickness in pixels of both rulers; tick lengths are fractions of it.
        /// </summary>
        private const int RULER_SIZE = 20;
        private readonly Panel m_pnlDocumentHost = new Panel();
        private readonly ListView m_lvComponents = new ListView();
        private readonly CRuler m_rulHorizontal;
        private readonly CRuler m_rulVertical;
        private readonly Panel m_pnlTop = new Panel();
        private Panel m_pnlDesign;
        private IDesignerHost m_Host;
        private Control m_ctlMouseSource;
        private EVisibleRulers m_eVisibleRulers = EVisibleRulers.Both;
        private GraphicsUnit m_guMeasureUnits = GraphicsUnit.Millimeter;

        public CDesignSurfaceControl()
        {
            m_rulHorizontal = new CRuler(this, true);
            m_rulVertical = new CRuler(this, false);
            m_pnlDocumentHost.Dock = DockStyle.Fill;
            m_pnlDocumentHost.BackColor = SystemColors.AppWorkspace;
            // Scrolling moves the sheet under the rulers, so their zero point has to be redrawn.
            m_pnlDocumentHost.Scroll += (s, e) => InvalidateRulers();
            m_lvComponents.Dock = DockStyle.Bottom;
            m_lvComponents.Height = 48;
            m_lvComponents.View = View.List;
            // Keeps the tray's selection visible after the focus moves to the sheet.
            m_lvComponents.HideSelection = false;
            m_lvComponents.SelectedIndexChanged += new EventHandler(Components_SelectedIndexChanged);
            m_pnlTop.Dock = DockStyle.Top;
            m_pnlTop.Height = RULER_SIZE;
            m_rulHorizontal.Dock = DockStyle.Fill;
            m_pnlTop.Controls.Add(m_rulHorizontal);
            // Docked controls added later take their edge first. So this spacer takes the left of
            // the top strip, and the horizontal ruler fills the rest, starting where the vertical
            // ruler's column ends.
            m_pnlTop.Controls.Add(new Panel { Dock = DockStyle.Left, Width = RULER_SIZE });
            m_rulVertical.Dock = DockStyle.Left;
            m_rulVertical.Width = RULER_SIZE;
            // Docking is laid out from the last-added control back. The tray takes the bottom, the
            // top strip the full width above, the vertical ruler the left of what remains, and the
            // document panel the rest. Changing this order changes which edge each control gets.
            Controls.Add(m_pnlDocumentHost);
            Controls.Add(m_rulVertical);
            Controls.Add(m_pnlTop);
            Controls.Add(m_lvComponents);
        }

        /// <summary>The scrolling panel that holds the sheet.</summary>
        public Panel DocumentHostPanel
        {
            get { return m_pnlDocumentHost; }
        }

        /// <summary>The tray of the components that aren't controls.</summary>
        public Control ComponentsPanel
        {
            get { return m_lvComponents; }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Panel DesignPanel
        {
            get { return m_pnlDesign; }
            set
            {
                // The old panel is unhooked and taken out first, so a replaced panel no longer
                // moves the rulers.
                if (m_pnlDesign != null)
                {
                    m_pnlDesign.LocationChanged -= DesignPanel_LocationChanged;
                    m_pnlDocumentHost.Controls.Remove(m_pnlDesign);
                }
                m_pnlDesign = value;
                if (value != null)
                {
                    m_pnlDocumentHost.Controls.Add(value);
                    // Moving the sheet panel inside the scrolling host shifts the rulers' zero.
                    value.LocationChanged += DesignPanel_LocationChanged;
                }
                InvalidateRulers();
            }
        }

        public GraphicsUnit MeasureUnits
        {
            get { return m_guMeasureUnits; }
            set
            {
                m_guMeasureUnits = value;
                InvalidateRulers();
            }
        }

        /// <summary>Marks the mouse position on the rulers.</summary>
        public bool MouseTrackingOn { get; set; }

        public EVisibleRulers VisibleRulers
        {
            get { return m_eVisibleRulers; }
            set
            {
                m_eVisibleRulers = value;
                // The whole top strip is hidden, spacer included, so the corner square goes with
                // the horizontal ruler.
                m_pnlTop.Visible = (value & EVisibleRulers.Horizontal) != 0;
                m_rulVertical.Visible = (value & EVisibleRulers.Vertical) != 0;
            }
        }

        /// <summary>The components selected in the tray.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IComponent[] SelectedComponents
        {
            get
            {
                List<IComponent> components = new List<IComponent>();
                foreach (ListViewItem item in m_lvComponents.SelectedItems)
                    components.Add((IComponent)item.Tag);
                return components.ToArray();
            }
        }

        /// <summary>Shows the components of this designer host in the tray; null empties it.</summary>
        public void SetDesignersHost(IDesignerHost host)
        {
            // The old host's events are dropped before the tray is cleared, so later changes in
            // that host can't alter the tray of the new one.
            if (m_Host != null)
            {
                IComponentChangeService oldChanges = m_Host.GetService(typeof(IComponentChangeService)) as IComponentChangeService;
                if (oldChanges != null)
                {
                    oldChanges.ComponentAdded -= ComponentChanges_ComponentAdded;
                    oldChanges.ComponentRemoved -= ComponentChanges_ComponentRemoved;
                    oldChanges.ComponentRename -= ComponentChanges_ComponentRename;
                }
            }
            if (m_ctlMouseSource != null)
                m_ctlMouseSource.MouseMove -= MouseSource_MouseMove;
            m_ctlMouseSource = null;
            m_lvComponents.Items.Clear();
            m_Host = host;
            if (host == null)
                return;

            foreach (IComponent component in host.Container.Components)
                AddTrayItem(component);
            IComponentChangeService changes = host.GetService(typeof(IComponentChangeService)) as IComponentChangeService;
            if (changes != null)
            {
                changes.ComponentAdded += ComponentChanges_ComponentAdded;
                changes.ComponentRemoved += ComponentChanges_ComponentRemoved;
                changes.ComponentRename += ComponentChanges_ComponentRename;
            }
            // The selection overlay lies over the sheet and gets the mouse moves.
            m_ctlMouseSource = host.GetService(typeof(SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService)) as Control;
            if (m_ctlMouseSource != null)
                m_ctlMouseSource.MouseMove += MouseSource_MouseMove;
        }

        private void AddTrayItem(IComponent component)
        {
            // Controls sit on the sheet itself, and unsited components have no name to show.
            if (component is Control || component.Site == null)
                return;
            ListViewItem item = new ListViewItem(component.Site.Name);
            item.Tag = component;
            m_lvComponents.Items.Add(item);
        }

        private void ComponentChanges_ComponentAdded(object sender, ComponentEventArgs e)
        {
            AddTrayItem(e.Component);
        }

        private void ComponentChanges_ComponentRemoved(object sender, ComponentEventArgs e)
        {
            foreach (ListViewItem item in m_lvComponents.Items)
            {
                if (item.Tag == e.Component)
                {
                    // The break stops at the first match, and it is also needed because the
                    // collection was just changed under the foreach.
                    m_lvComponents.Items.Remove(item);
                    break;
                }
            }
        }

        private void ComponentChanges_ComponentRename(object sender, ComponentRenameEventArgs e)
        {
            // Every item holding the component is renamed.
            foreach (ListViewItem item in m_lvComponents.Items)
                if (item.Tag == e.Component)
                    item.Text = e.NewName;
        }

        private void Components_SelectedIndexChanged(object sender, EventArgs e)
        {
            ISelectionService selection = m_Host == null ? null : m_Host.GetService(typeof(ISelectionService)) as ISelectionService;
            // Clearing the tray's selection leaves the designer's selection as it was; otherwise
            // the tray's selected items replace it.
            if (selection != null && m_lvComponents.SelectedItems.Count > 0)
                selection.SetSelectedComponents(SelectedComponents, SelectionTypes.Replace);
        }

        private void MouseSource_MouseMove(object sender, MouseEventArgs e)
        {
            // The rulers read the mouse position themselves when they repaint.
            if (MouseTrackingOn)
                InvalidateRulers();
        }

        private void DesignPanel_LocationChanged(object sender, EventArgs e)
        {
            InvalidateRulers();
        }

        private void InvalidateRulers()
        {
            m_rulHorizontal.Invalidate();
            m_rulVertical.Invalidate();
        }

        /// <summary>One ruler: ticks in the measure units from the sheet's top-left corner.</summary>
        private class CRuler : Control
        {
            private readonly CDesignSurfaceControl m_Owner;
            private readonly bool m_bHorizontal;

            public CRuler(CDesignSurfaceControl owner, bool horizontal)
            {
                m_Owner = owner;
                m_bHorizontal = horizontal;
                BackColor = SystemColors.Window;
                SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint, true);
            }

            protected override void OnPaint(PaintEventArgs e)
            {
                base.OnPaint(e);
                Graphics g = e.Graphics;
                // Length along the ruler's axis; ticks beyond it are not drawn.
                int length = m_bHorizontal ? Width : Height;
                // Draws a border on the sheet side: the bottom edge of the horizontal ruler and
                // the right edge of the vertical one.
                g.DrawLine(SystemPens.ControlDark, m_bHorizontal ? 0 : Width - 1, m_bHorizontal ? Height - 1 : 0, m_bHorizontal ? Width : Width - 1, m_bHorizontal ? Height - 1 : Height);

                // The zero of the ruler is the sheet's corner, as placed in the scrolling panel.
                Panel host = m_Owner.DocumentHostPanel;
                Point corner = m_Owner.DesignPanel != null ? m_Owner.DesignPanel.Location : Point.Empty;
                // The corner is in the host panel's client coordinates, and going through screen
                // coordinates gives it in the ruler's. The origin is therefore negative when the
                // sheet's corner has scrolled past the ruler's start.
                Point zeroScreen = host.PointToScreen(corner);
                Point zero = PointToClient(zeroScreen);
                int origin = m_bHorizontal ? zero.X : zero.Y;

                float dpi = m_bHorizontal ? g.DpiX : g.DpiY;
                float pixelsPerUnit, step;
                int labelEvery;
                // Inches get eighth-inch ticks labelled each inch, and pixels get ten-pixel ticks
                // labelled each 100. Every other unit is drawn in millimetres, with a label every
                // 10 mm.
                switch (m_Owner.MeasureUnits)
                {
                    case GraphicsUnit.Inch: pixelsPerUnit = dpi; step = 0.125f; labelEvery = 8; break;
                    case GraphicsUnit.Pixel: pixelsPerUnit = 1; step = 10; labelEvery = 10; break;
                    default: pixelsPerUnit = dpi / 25.4f; step = 1; labelEvery = 10; break;
                }

                // Index of the first tick at or before the ruler's start. At 96 dpi in millimetres
                // one tick is 3.78 px. With an origin of 30, -30 / 3.78 = -7.94 floors to -8, and
                // its position 30 + round(-30.24) = 0 is the ruler's edge; ticks left of the sheet
                // get negative labels.
                int first = (int)Math.Floor(-origin / (pixelsPerUnit * step));
                using (Font font = new Font(Font.FontFamily, 6.5f))
                {
                    // The loop ends when a tick passes the ruler's length.
                    for (int i = first; ; i++)
                    {
                        int pos = origin + (int)Math.Round(i * step * pixelsPerUnit);
                        if (pos > length)
                            break;
                        // Labelled ticks are half the ruler, middle ticks (half an inch, 5 mm, 50
                        // px) a third, and the rest a fifth. C#'s % keeps the sign, so negative
                        // indices follow the same pattern.
                        int tick = i % labelEvery == 0 ? RULER_SIZE / 2 : (i % (labelEvery / 2) == 0 ? RULER_SIZE / 3 : RULER_SIZE / 5);
                        if (m_bHorizontal)
                            g.DrawLine(SystemPens.ControlText, pos, RULER_SIZE - tick, pos, RULER_SIZE);
                        else
                            g.DrawLine(SystemPens.ControlText, RULER_SIZE - tick, pos, RULER_SIZE, pos);
                        if (i % labelEvery == 0)
                        {
                            // Index times step gives the value in units: tick 16 in inches is 2,
                            // and tick 10 in pixels is 100.
                            string text = ((int)Math.Round(i * step)).ToString();
                            if (m_bHorizontal)
                                g.DrawString(text, font, SystemBrushes.ControlText, pos + 1, 0);
                            else
                                g.DrawString(text, font, SystemBrushes.ControlText, 0, pos + 1);
                        }
                    }
                }

                if (m_Owner.MouseTrackingOn)
                {
                    // Control.MousePosition is in screen coordinates. Only a mouse within the
                    // ruler's length gets a red mark.
                    Point mouse = PointToClient(Control.MousePosition);
                    int at = m_bHorizontal ? mouse.X : mouse.Y;
                    if (at >= 0 && at <= length)
                    {
                        if (m_bHorizontal)
                            g.DrawLine(Pens.Red, at, 0, at, RULER_SIZE);
                        else
                            g.DrawLine(Pens.Red, 0, at, RULER_SIZE, at);
                    }
                }
            }
        }
    }
}
