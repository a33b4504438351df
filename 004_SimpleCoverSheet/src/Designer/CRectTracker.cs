/*
 * Draws and drives the selection frames of the designer. Draw paints a dotted frame with eight
 * handles around each selected control on the surface that holds the root, plus any rubber band in
 * progress. HitTest finds the handle or body under a screen point and remembers the control it
 * belongs to; SetCursor and Track both start from it. Track and TrackRubberBand poll the mouse
 * through CDesignerInput in a loop run by TrackMouse until the left button is released, redrawing
 * the overlay at each step. An Esc key filter sets the cancelled flag that stops the loop and
 * makes both drags undo their effect.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using SimpleCoverSheet.Designer.Services;
using SimpleCoverSheet.Localization;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SimpleCoverSheet.Tests")]

namespace SimpleCoverSheet.Designer
{
    /// <summary>
    /// The mouse and keyboard state the designer reads while it tracks a drag; the tests put a
    /// scripted state in its place.
    /// </summary>
    internal static class CDesignerInput
    {
        /// <summary>
        /// Replaceable delegates; TrackMouse reads only these, so a test can script a whole drag
        /// without a real mouse.
        /// </summary>
        internal static Func<MouseButtons> MouseButtons = () => Control.MouseButtons;
        internal static Func<Point> MousePosition = () => Control.MousePosition;
        internal static Func<Keys> ModifierKeys = () => Control.ModifierKeys;
    }

    /// <summary>
    /// Draws the selection frames and handles, and tracks the mouse while a drag moves or resizes
    /// the selected controls or draws a rubber band. Points passed in are screen coordinates; the
    /// frames are drawn in the coordinates of the overlay's parent panel. Esc cancels a drag.
    /// </summary>
    public class CRectTracker
    {
        /// <summary>
        /// Handles are squares of this side centered on the frame's corners and edge midpoints.
        /// </summary>
        private const int HANDLE_SIZE = 7;
        /// <summary>
        /// Smallest width and height a resize without inversion leaves, and the smallest rubber
        /// band counted as drawn.
        /// </summary>
        private const int MIN_SIZE = 4;
        private readonly IDesignerHost m_Host;
        /// <summary>
        /// Stays Empty unless the last rubber band was completed and large enough.
        /// </summary>
        private Rectangle m_rcCreated = Rectangle.Empty;
        private Rectangle m_rcRubberBand = Rectangle.Empty;
        /// <summary>
        /// Set by HitTest to the control whose handle or body was found; Track resizes only this
        /// control.
        /// </summary>
        private Control m_ctlHit;
        /// <summary>
        /// Reset at the start of each tracked drag and set by EscapeFilter when Esc is pressed.
        /// </summary>
        private bool m_bCancelled;

        public enum TrackerHit
        {
            hitNothing = -1,
            hitTopLeft = 0,
            hitTopRight = 1,
            hitBottomRight = 2,
            hitBottomLeft = 3,
            hitTop = 4,
            hitRight = 5,
            hitBottom = 6,
            hitLeft = 7,
            hitMiddle = 8
        }

        public CRectTracker(IDesignerHost host)
        {
            m_Host = host;
        }

        public Control[] MessageReceivers { get; set; }

        /// <summary>The last rubber band, in screen coordinates.</summary>
        public Rectangle CreatedRectangle
        {
            get { return m_rcCreated; }
        }

        private ISelectionService SelectionService
        {
            get
            {
                // Throws rather than returning null, so callers can use the service without a
                // check.
                ISelectionService service = m_Host.GetService(typeof(ISelectionService)) as ISelectionService;
                if (service == null)
                    throw new InvalidOperationException(Localizer.CRectTracker_CouldNotGetSelectionService);
                return service;
            }
        }

        private Control Surface
        {
            get
            {
                Control root = m_Host.RootComponent as Control;
                // Frames are drawn in the client coordinates of the root's parent, which is why
                // the root itself is never framed.
                return root == null ? null : root.Parent;
            }
        }

        /// <summary>The selected controls on the sheet, the primary one first.</summary>
        private List<Control> SelectedControls()
        {
            List<Control> controls = new List<Control>();
            foreach (object component in SelectionService.GetSelectedComponents())
            {
                Control control = component as Control;
                // The root and controls without a parent are skipped; ScreenBounds below needs a
                // parent.
                if (control != null && control != m_Host.RootComponent && control.Parent != null)
                    controls.Add(control);
            }
            return controls;
        }

        private static Rectangle ScreenBounds(Control control)
        {
            return control.Parent.RectangleToScreen(control.Bounds);
        }

        private static Rectangle[] Handles(Rectangle r)
        {
            // Example: for r = (10, 20, 100, 50), x1 = 7, x2 = 57, x3 = 106 and y1 = 17, y2 = 42,
            // y3 = 66, so each handle straddles its edge by about half its size.
            int h = HANDLE_SIZE, x1 = r.Left - h / 2, x2 = r.Left + r.Width / 2 - h / 2, x3 = r.Right - h / 2 - 1;
            int y1 = r.Top - h / 2, y2 = r.Top + r.Height / 2 - h / 2, y3 = r.Bottom - h / 2 - 1;
            // In TrackerHit order: corners clockwise from top-left, then top, right, bottom, left.
            return new[]
            {
                new Rectangle(x1, y1, h, h), new Rectangle(x3, y1, h, h), new Rectangle(x3, y3, h, h), new Rectangle(x1, y3, h, h),
                new Rectangle(x2, y1, h, h), new Rectangle(x3, y2, h, h), new Rectangle(x2, y3, h, h), new Rectangle(x1, y2, h, h)
            };
        }

        public void Draw(Graphics g)
        {
            Control surface = Surface;
            if (surface == null)
                return;
            bool primary = true;
            foreach (Control control in SelectedControls())
            {
                // Selection bounds are kept in screen coordinates and converted to the surface
                // here.
                Rectangle r = surface.RectangleToClient(ScreenBounds(control));
                using (Pen pen = new Pen(SystemColors.Highlight) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dot })
                    g.DrawRectangle(pen, r.X - 1, r.Y - 1, r.Width + 1, r.Height + 1);
                foreach (Rectangle handle in Handles(r))
                {
                    // Only the first control, the primary one, gets white handles; the others are
                    // filled with the highlight color.
                    g.FillRectangle(primary ? Brushes.White : SystemBrushes.Highlight, handle);
                    g.DrawRectangle(Pens.Black, handle);
                }
                primary = false;
            }
            if (!m_rcRubberBand.IsEmpty)
            {
                Rectangle r = surface.RectangleToClient(m_rcRubberBand);
                using (Pen pen = new Pen(Color.Black) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dash })
                    g.DrawRectangle(pen, r);
            }
        }

        /// <summary>What of the selection lies under a screen point: a handle, the inside, or nothing.</summary>
        public TrackerHit HitTest(Point point)
        {
            // Cleared so a miss leaves no control for Track to resize.
            m_ctlHit = null;
            foreach (Control control in SelectedControls())
            {
                Rectangle r = ScreenBounds(control);
                Rectangle[] handles = Handles(r);
                for (int i = 0; i < handles.Length; i++)
                {
                    // A control's handles are tested before its body, and controls in selection
                    // order, so where frames overlap the first match wins; handles reach outside
                    // the bounds and can be hit there.
                    if (handles[i].Contains(point))
                    {
                        m_ctlHit = control;
                        // The handle index maps to the hit value because Handles returns them in
                        // TrackerHit order.
                        return (TrackerHit)i;
                    }
                }
                if (r.Contains(point))
                {
                    m_ctlHit = control;
                    return TrackerHit.hitMiddle;
                }
            }
            return TrackerHit.hitNothing;
        }

        /// <summary>Shows the resize or move cursor over the selection; false elsewhere.</summary>
        public bool SetCursor(int hitTest, Point point)
        {
            Cursor cursor;
            // HitTest also updates the control a following Track would use.
            switch (HitTest(point))
            {
                case TrackerHit.hitTopLeft:
                case TrackerHit.hitBottomRight: cursor = Cursors.SizeNWSE; break;
                case TrackerHit.hitTopRight:
                case TrackerHit.hitBottomLeft: cursor = Cursors.SizeNESW; break;
                case TrackerHit.hitTop:
                case TrackerHit.hitBottom: cursor = Cursors.SizeNS; break;
                case TrackerHit.hitLeft:
                case TrackerHit.hitRight: cursor = Cursors.SizeWE; break;
                case TrackerHit.hitMiddle: cursor = Cursors.SizeAll; break;
                default: return false;
            }
            ISelectionUIOverlayService overlay = m_Host.GetService(typeof(ISelectionUIOverlayService)) as ISelectionUIOverlayService;
            if (overlay != null)
                overlay.SetCursor(cursor);
            return true;
        }

        /// <summary>
        /// Moves the selected controls (or resizes the one whose handle is under the point) while
        /// the left button is held. Returns whether anything moved; Esc puts everything back.
        /// </summary>
        public bool Track(Control control, Point point, bool allowInvert)
        {
            TrackerHit hit = HitTest(point);
            if (hit == TrackerHit.hitNothing)
                return false;
            // A body hit moves the whole selection, a handle resizes only the control it belongs
            // to.
            List<Control> controls = hit == TrackerHit.hitMiddle ? SelectedControls() : new List<Control> { m_ctlHit };
            Rectangle[] original = new Rectangle[controls.Count];
            for (int i = 0; i < controls.Count; i++)
                original[i] = controls[i].Bounds;

            bool moved = false;
            Point last = point;
            TrackMouse(control, current =>
            {
                // Repeated positions are skipped, so holding still neither redraws nor counts as a
                // move.
                if (current == last)
                    return;
                last = current;
                // The delta is always measured from the start point and applied to the original
                // bounds, so no drift builds up and Esc can restore them exactly. Example: start
                // (100, 100), current (110, 95) gives a delta of (10, -5), moving a control at
                // (20, 30) to (30, 25).
                Size delta = new Size(current.X - point.X, current.Y - point.Y);
                for (int i = 0; i < controls.Count; i++)
                    controls[i].Bounds = hit == TrackerHit.hitMiddle
                        ? new Rectangle(original[i].Location + delta, original[i].Size)
                        : Resize(original[i], hit, delta, allowInvert);
                moved = true;
                Redraw();
            });

            if (m_bCancelled)
            {
                // Esc puts back every control's original bounds and reports no move.
                for (int i = 0; i < controls.Count; i++)
                    controls[i].Bounds = original[i];
                Redraw();
                return false;
            }
            if (moved)
            {
                IComponentChangeService changes = m_Host.GetService(typeof(IComponentChangeService)) as IComponentChangeService;
                string member = hit == TrackerHit.hitMiddle ? "Location" : "Size";
                for (int i = 0; i < controls.Count && changes != null; i++)
                    changes.OnComponentChanged(controls[i], TypeDescriptor.GetProperties(controls[i])[member], null, null);
            }
            return moved;
        }

        /// <summary>
        /// Draws a rubber band from the point while the left button is held. Returns true and sets
        /// CreatedRectangle when a band of some size was drawn; Esc cancels it.
        /// </summary>
        public bool TrackRubberBand(Control control, Point point, bool allowInvert)
        {
            m_rcCreated = Rectangle.Empty;
            Rectangle band = Rectangle.Empty;
            TrackMouse(control, current =>
            {
                // The band is normalized whichever way the mouse goes. Example: start (50, 80),
                // current (30, 120) gives left 30, top 80, right 50, bottom 120.
                band = Rectangle.FromLTRB(Math.Min(point.X, current.X), Math.Min(point.Y, current.Y),
                    Math.Max(point.X, current.X), Math.Max(point.Y, current.Y));
                if (band != m_rcRubberBand)
                {
                    m_rcRubberBand = band;
                    Redraw();
                }
            });
            // Cleared and redrawn so the band disappears from the overlay once the drag ends.
            m_rcRubberBand = Rectangle.Empty;
            Redraw();
            // A band under MIN_SIZE in either direction is treated as a click.
            if (m_bCancelled || band.Width < MIN_SIZE || band.Height < MIN_SIZE)
                return false;
            m_rcCreated = band;
            return true;
        }

        private static Rectangle Resize(Rectangle r, TrackerHit hit, Size delta, bool allowInvert)
        {
            int left = r.Left, top = r.Top, right = r.Right, bottom = r.Bottom;
            // Only the edges the handle touches move; corner handles move two edges, side handles
            // one.
            if (hit == TrackerHit.hitTopLeft || hit == TrackerHit.hitBottomLeft || hit == TrackerHit.hitLeft)
                left += delta.Width;
            if (hit == TrackerHit.hitTopRight || hit == TrackerHit.hitBottomRight || hit == TrackerHit.hitRight)
                right += delta.Width;
            if (hit == TrackerHit.hitTopLeft || hit == TrackerHit.hitTopRight || hit == TrackerHit.hitTop)
                top += delta.Height;
            if (hit == TrackerHit.hitBottomLeft || hit == TrackerHit.hitBottomRight || hit == TrackerHit.hitBottom)
                bottom += delta.Height;
            if (allowInvert)
                return Rectangle.FromLTRB(Math.Min(left, right), Math.Min(top, bottom), Math.Max(left, right), Math.Max(top, bottom));
            if (right - left < MIN_SIZE)
            {
                // The moved edge is the one pulled back. Example: r = (10, 10, 20, 20) dragged by
                // its left handle 18 to the right gives left 28 and right 30; the width of 2 is
                // under 4, so left becomes 26.
                if (left != r.Left) left = right - MIN_SIZE; else right = left + MIN_SIZE;
            }
            if (bottom - top < MIN_SIZE)
            {
                if (top != r.Top) top = bottom - MIN_SIZE; else bottom = top + MIN_SIZE;
            }
            return Rectangle.FromLTRB(left, top, right, bottom);
        }

        /// <summary>Runs the events while the left button is down and hands each mouse position on.</summary>
        private void TrackMouse(Control control, Action<Point> moved)
        {
            m_bCancelled = false;
            EscapeFilter filter = new EscapeFilter(this);
            // The filter is installed before the loop so Esc reaches it during DoEvents.
            Application.AddMessageFilter(filter);
            if (control != null)
                control.Capture = true;
            try
            {
                while ((CDesignerInput.MouseButtons() & MouseButtons.Left) != 0 && !m_bCancelled)
                {
                    moved(CDesignerInput.MousePosition());
                    // DoEvents lets paint messages and the Esc filter run, since the loop holds
                    // the UI thread; the sleep keeps the polling from spinning.
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(10);
                }
                if (!m_bCancelled)
                    moved(CDesignerInput.MousePosition());
            }
            finally
            {
                // In finally so capture and the filter are released even when a callback throws.
                if (control != null)
                    control.Capture = false;
                Application.RemoveMessageFilter(filter);
            }
        }

        private void Redraw()
        {
            CSelectionUIOverlay overlay = m_Host.GetService(typeof(ISelectionUIOverlayService)) as CSelectionUIOverlay;
            if (overlay != null)
            {
                overlay.InvalidateEx();
                // Update paints the invalidated area at once, so the frames follow the mouse
                // inside the polling loop.
                overlay.Update();
            }
        }

        /// <summary>Cancels the drag when Esc is pressed.</summary>
        private class EscapeFilter : IMessageFilter
        {
            private readonly CRectTracker m_Tracker;

            public EscapeFilter(CRectTracker tracker)
            {
                m_Tracker = tracker;
            }

            public bool PreFilterMessage(ref Message m)
            {
                // 0x100 is WM_KEYDOWN.
                if (m.Msg == 0x100 && (int)m.WParam == (int)Keys.Escape)
                {
                    m_Tracker.m_bCancelled = true;
                    // Returning true keeps the Esc key from reaching any control.
                    return true;
                }
                return false;
            }
        }
    }

    /// <summary>
    /// Carries the start point of a selection to handlers.
    /// </summary>
    public class CSelectionStartedEvenArgs : EventArgs
    {
        public CSelectionStartedEvenArgs(Point selectionStart)
        {
            SelectionStart = selectionStart;
        }

        public Point SelectionStart { get; private set; }
    }

    public class CContextMenuRequestedEventArgs : EventArgs
    {
        public CContextMenuRequestedEventArgs(int x, int y)
        {
            // The coordinates are combined into a single Point for handlers.
            Point = new Point(x, y);
        }

        public Point Point { get; private set; }
    }
}
