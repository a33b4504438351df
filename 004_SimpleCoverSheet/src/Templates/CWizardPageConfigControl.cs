using System;
using System.Drawing;
using System.Windows.Forms;
using BarcodeConfigurator;

namespace SimpleCoverSheet.Templates
{
    /// <summary>
    /// The template editor's settings of one configurable object (a wizard page header or the
    /// template itself): its caption over the controls it offers, stacked top to bottom.
    /// </summary>
    public class CWizardPageConfigControl : UserControl
    {
        private readonly GroupBox m_gbxFrame = new GroupBox();

        public CWizardPageConfigControl(IConfigurableObject configurableObject)
        {
            if (configurableObject == null)
                throw new ArgumentNullException("configurableObject");
            ConfiguredObject = configurableObject;

            m_gbxFrame.Text = configurableObject.Caption;
            m_gbxFrame.Dock = DockStyle.Fill;
            Controls.Add(m_gbxFrame);

            Control[] controls = configurableObject.GetListOfControlsToConfigure() ?? new Control[0];
            int top = 18;
            int width = 0;
            foreach (Control control in controls)
            {
                top += control.Height + 4;
                width = Math.Max(width, control.Width);
            }
            // Sized before the controls go in, so their anchors keep a 6 px margin when it widens.
            Size = new Size(width + 12, top + 6);
            top = 18;
            foreach (Control control in controls)
            {
                control.SetBounds(6, top, width, control.Height);
                control.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
                m_gbxFrame.Controls.Add(control);
                top += control.Height + 4;
            }
        }

        public IConfigurableObject ConfiguredObject { get; private set; }
    }
}
