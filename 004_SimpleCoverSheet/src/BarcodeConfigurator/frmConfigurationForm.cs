using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Neodynamic.WinControls.BarcodeProfessional;

namespace BarcodeConfigurator
{
    /// <summary>
    /// Barcode settings: a property grid on the barcode control itself, so changes apply at once.
    /// Each change is reported through PropertyChanged.
    /// </summary>
    public class frmConfigurationForm : Form, INotifyPropertyChanged
    {
        private readonly PropertyGrid m_pgBarcode;
        private readonly Button m_btnClose;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <param name="units">Measure units of the sheet (the barcode's own sizes are in pixels).</param>
        /// <param name="barcode">The barcode to configure.</param>
        public frmConfigurationForm(GraphicsUnit units, BarcodeProfessional barcode)
        {
            if (barcode == null)
                throw new ArgumentNullException("barcode");

            Text = "Barcode settings";
            FormBorderStyle = FormBorderStyle.SizableToolWindow;
            StartPosition = FormStartPosition.CenterParent;
            ShowInTaskbar = false;
            ClientSize = new Size(360, 460);

            m_pgBarcode = new PropertyGrid();
            m_pgBarcode.Dock = DockStyle.Fill;
            m_pgBarcode.ToolbarVisible = false;
            m_pgBarcode.SelectedObject = barcode;
            m_pgBarcode.PropertyValueChanged += PropertyValueChanged;

            m_btnClose = new Button();
            m_btnClose.Text = "OK";
            m_btnClose.DialogResult = DialogResult.OK;
            m_btnClose.Dock = DockStyle.Bottom;

            Controls.Add(m_pgBarcode);
            Controls.Add(m_btnClose);
            AcceptButton = m_btnClose;
            CancelButton = m_btnClose;
        }

        /// <summary>The property grid showing the barcode.</summary>
        public PropertyGrid PropertyGrid
        {
            get { return m_pgBarcode; }
        }

        private void PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null && e.ChangedItem != null && e.ChangedItem.PropertyDescriptor != null)
                handler(this, new PropertyChangedEventArgs(e.ChangedItem.PropertyDescriptor.Name));
        }
    }
}
