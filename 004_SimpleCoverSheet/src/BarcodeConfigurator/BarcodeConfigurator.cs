using System;
using System.Drawing;
using System.Windows.Forms;

using Neodynamic.WinControls.BarcodeProfessional;

namespace BarcodeConfigurator
{
    /// <summary>An object that the template editor configures through a list of controls.</summary>
    public interface IConfigurableObject
    {
        string Caption { get; }
        Control[] GetListOfControlsToConfigure();
    }

    /// <summary>
    /// The barcode control used on cover sheets: the barcode library's control, with the
    /// settings that suit a sheet as its starting point.
    /// </summary>
    [System.ComponentModel.ToolboxItem(false)]
    public class CFixedBarcode : BarcodeProfessional
    {
        public CFixedBarcode()
        {
            BackColor = Color.White;
            ForeColor = Color.Black;
            BarColor = Color.Black;
        }
    }

    /// <summary>Names the symbology a CBarcodeTypeBase class sets up.</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class CBarcodeTypeAttribute : Attribute
    {
        public CBarcodeTypeAttribute(Symbology symbology)
        {
            Symbology = symbology;
        }

        public Symbology Symbology { get; private set; }
    }

    /// <summary>A valid sample value of a symbology, drawn while the sheet is designed.</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class CBarcodeTypeDummyValueAttribute : Attribute
    {
        public CBarcodeTypeDummyValueAttribute(string dummyValue)
        {
            DummyValue = dummyValue;
        }

        public string DummyValue { get; private set; }
    }

    /// <summary>
    /// Default settings of one symbology. Each public subclass carries a CBarcodeTypeAttribute
    /// and a CBarcodeTypeDummyValueAttribute and has a parameterless constructor.
    /// </summary>
    public abstract class CBarcodeTypeBase
    {
        /// <summary>Bar height of 1D symbols, in pixels.</summary>
        protected virtual int BarHeight { get { return 50; } }

        /// <summary>Module width, in pixels.</summary>
        protected virtual int BarWidth { get { return 2; } }

        /// <summary>Human-readable text under the symbol.</summary>
        protected virtual bool DisplayCode { get { return true; } }

        public virtual void SetDefaultValuesForBarcode(ref CFixedBarcode barcode)
        {
            if (barcode == null)
                return;
            barcode.BarHeight = BarHeight;
            barcode.BarWidth = BarWidth;
            barcode.DisplayCode = DisplayCode;
        }
    }

    /// <summary>
    /// A caption and a text box side by side. Text is the text box's text, and TextChanged fires
    /// as the user types.
    /// </summary>
    [System.ComponentModel.ToolboxItem(false)]
    public class CBaseTextboxControl : UserControl
    {
        private readonly Label m_lblCaption;
        private readonly TextBox m_txtText;

        /// <param name="caption">Caption text.</param>
        /// <param name="text">Initial text.</param>
        /// <param name="captionSize">Size of the caption; the text box takes the rest of the width.</param>
        public CBaseTextboxControl(string caption, string text, Size captionSize)
        {
            m_lblCaption = new Label();
            m_lblCaption.Text = caption;
            m_lblCaption.AutoSize = false;
            m_lblCaption.Size = captionSize;
            m_lblCaption.Dock = DockStyle.Left;
            m_lblCaption.TextAlign = ContentAlignment.MiddleLeft;

            m_txtText = new TextBox();
            m_txtText.Text = text;
            m_txtText.Dock = DockStyle.Fill;
            m_txtText.TextChanged += delegate(object sender, EventArgs e) { OnTextChanged(e); };

            Height = Math.Max(captionSize.Height, m_txtText.PreferredHeight);
            Width = captionSize.Width + 200;
            Controls.Add(m_txtText);
            Controls.Add(m_lblCaption);
        }

        [System.ComponentModel.Browsable(true)]
        public override string Text
        {
            get { return m_txtText.Text; }
            set { m_txtText.Text = value; }
        }
    }
}
