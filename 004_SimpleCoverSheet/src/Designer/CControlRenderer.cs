using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace SimpleCoverSheet.Designer
{
    /// <summary>
    /// Renders controls into a Graphics back to front, children included and cut at their parent's
    /// edges (Mono's DrawToBitmap leaves the children out).
    /// </summary>
    internal static class CControlRenderer
    {
        /// <summary>Paints the parent's background and the siblings below the control, in its coordinates.</summary>
        internal static void PaintSiblingsBelow(Control control, Graphics g)
        {
            Control parent = control.Parent;
            if (parent == null)
                return;
            g.Clear(parent.BackColor);
            int index = parent.Controls.GetChildIndex(control);
            for (int i = parent.Controls.Count - 1; i > index; i--)
            {
                Control sibling = parent.Controls[i];
                if (sibling.Visible)
                    Render(sibling, g, new Point(sibling.Left - control.Left, sibling.Top - control.Top));
            }
        }

        // A control's own Visible flag: Visible reads false for every child of a hidden window (a
        // /hide run), while a field hidden by its data is hidden by its own flag (Mono's name).
        private static readonly System.Reflection.PropertyInfo s_piOwnVisible =
            typeof(Control).GetProperty("VisibleInternal", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);

        internal static void Render(Control control, Graphics g, Point at)
        {
            if (control.Width <= 0 || control.Height <= 0)
                return;
            using (Bitmap image = new Bitmap(control.Width, control.Height))
            {
                control.DrawToBitmap(image, new Rectangle(0, 0, control.Width, control.Height));
                g.DrawImage(image, at);
            }
            // Children are cut at the control's edges, as Windows draws them.
            GraphicsState state = g.Save();
            g.IntersectClip(new Rectangle(at, control.Size));
            for (int i = control.Controls.Count - 1; i >= 0; i--)
            {
                Control child = control.Controls[i];
                bool shown = s_piOwnVisible != null ? (bool)s_piOwnVisible.GetValue(child, null) : child.Visible;
                if (shown)
                    Render(child, g, new Point(at.X + child.Left, at.Y + child.Top));
            }
            g.Restore(state);
        }
    }
}
