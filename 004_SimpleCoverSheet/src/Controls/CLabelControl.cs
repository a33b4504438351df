/*
 * A coversheet label control that builds its shown text from a label part, a separator and a
 * value, measures that text, and positions it inside the control according to TextAlignment. The
 * label type drives most behaviour: scsNotSet turns AutoSize off, has no design value and draws an
 * underscore line to the right of the text, while the other types size the control around the
 * measured text. Changes to text, value, name, font, site or separator all lead to SetDisplayText,
 * which calls SetTextRectangle, then SetSize, SetUnderscoreParams and DoLayout, and DoLayout ends
 * by invalidating the control. Binary deserialization stores its SerializationInfo first and
 * applies it only in OnDeserialization.
 */
namespace SimpleCoverSheet.Controls
{
    using SimpleCoverSheet.ControlDesigners;
    using SimpleCoverSheet.Converters;
    using SimpleCoverSheet.Localization;
    using SimpleCoverSheet.Utils;
    using SimpleCoversheet;
    using SimpleCoversheet.Controls.Utils;
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Drawing.Drawing2D;
    using System.Runtime.Serialization;
    using System.Security.Permissions;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using System.Xml;
    using System.Xml.Schema;
    using System.Xml.Serialization;

    /// <summary>
    /// Serializable in binary through ISerializable with a deserialization callback, and in XML
    /// through IXmlSerializable.
    /// </summary>
    [Serializable, CCustomClassName("ClassName_CLabelControl"), ToolboxBitmap(typeof(CLabelControl), "Resources.CCoversheetLabel.bmp"), Designer(typeof(CCoversheetLabelDesigner)), SimpleCoversheet.Controls.CDisplayName("Label")]
    public sealed class CLabelControl : CCoversheetFieldControl, ISerializable, IDeserializationCallback, IXmlSerializable
    {
        // Fields
        private const string STR_DEFAULT_TEXTVALUE_SEPARATOR = ": ";
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Text as drawn: label part, separator and value, possibly re-broken into CRLF lines by
        /// word wrapping.
        /// </summary>
        private string m_sDisplayText;
        private string m_sTextValueSeparator = ": ";
        private bool m_bWordWrap;
        /// <summary>
        /// SetLabelType acts only when the requested type differs from this field, so a type equal
        /// to its initial value skips the AutoSize and design-value setup.
        /// </summary>
        private ESCSLabelType m_eltLabelType;
        private Color m_clrBorderColor;
        private ContentAlignment m_algnAlignment = ContentAlignment.TopLeft;
        /// <summary>
        /// Size comes from measuring the text, and position comes from DoLayout relative to the
        /// display rectangle.
        /// </summary>
        private Rectangle m_rectTextRectangle;
        /// <summary>
        /// Underscore length (Width) and thickness (Height); used only for scsNotSet labels.
        /// </summary>
        private Size m_szUnderscoreSize;
        /// <summary>
        /// Built from the text brush, so the underscore uses the ForeColor captured at
        /// construction.
        /// </summary>
        private Pen m_pnUnderscorePen;
        private SolidBrush m_brTextBrush;
        /// <summary>
        /// Kept from the deserialization constructor until OnDeserialization applies it and clears
        /// it.
        /// </summary>
        private SerializationInfo m_siSerializationInfo;

        // Methods
        public CLabelControl()
            : this(ESCSLabelType.scsNotSet, string.Empty, null, null, false, true)
        {
        }

        public CLabelControl(ESCSLabelType labelType)
            : this(labelType, string.Empty, null, null, false, true)
        {
        }

        /// <summary>
        /// The pen and brush are created before SetLabelType, because that call leads to
        /// SetUnderscoreParams, which may set the pen width.
        /// </summary>
        public CLabelControl(ESCSLabelType labelType, string name, string value, string eInfo, bool cycle, bool showLabelName)
        {
            // Only null is rejected; an empty name is accepted.
            if (name == null)
            {
                throw new ArgumentNullException(SimpleCoverSheet.Localization.Localizer.Error_CannotSetCoversheetControlNameToNull);
            }
            this.InitializeComponent();
            this.m_brTextBrush = new SolidBrush(this.ForeColor);
            this.m_pnUnderscorePen = new Pen(this.m_brTextBrush);
            this.m_pnUnderscorePen.StartCap = LineCap.Round;
            this.m_pnUnderscorePen.EndCap = LineCap.Round;
            this.SetLabelType(labelType);
            base.Name = name;
            this.Value = value;
            this.ExtraInfo = eInfo;
            base.IsCycled = cycle;
            this.SetDisplayText();
        }

        /// <summary>
        /// Runs the normal construction and only stores si; the properties are applied later in
        /// OnDeserialization, after the object graph exists.
        /// </summary>
        private CLabelControl(SerializationInfo si, StreamingContext context)
            : this()
        {
            this.m_siSerializationInfo = si;
        }

        /// <summary>
        /// Picks the fill source by label type: database types read from the database, file types
        /// from a file, and user-input or unset types take a single value. Any other type falls
        /// through, and the base call runs in every case.
        /// </summary>
        public override void GetValues()
        {
            if ((this.m_eltLabelType == ESCSLabelType.scsPopDBLabel) || (this.m_eltLabelType == ESCSLabelType.scsUserDBLabel))
            {
                this.FillFromDatabase();
            }
            else if ((this.m_eltLabelType == ESCSLabelType.scsTextFileLabel) || (this.m_eltLabelType == ESCSLabelType.scsUserTextLabel))
            {
                this.FillFromFile();
            }
            else if ((this.m_eltLabelType == ESCSLabelType.scsUserInputLabel) || (this.m_eltLabelType == ESCSLabelType.scsNotSet))
            {
                this.SetSingleValue();
            }
            base.GetValues();
        }

        #region ISerializable Members

        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        void System.Runtime.Serialization.ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
        {
            CBinarySerializeHelper.GetObjectData(this, info);
        }
        #endregion

        #region IDeserializationCallback Members

        /// <summary>
        /// Applies the stored properties through the helper and then drops the reference.
        /// </summary>
        public void OnDeserialization(object sender)
        {
            CBinarySerializeHelper.DeserializeObjectProperties(this, this.m_siSerializationInfo);
            this.m_siSerializationInfo = null;
        }
        #endregion

        #region IXmlSerializable Members

        XmlSchema IXmlSerializable.GetSchema()
        {
            return null;
        }

        void IXmlSerializable.ReadXml(XmlReader reader)
        {
            // These properties are applied first, in this order: AutoSize depends on the label
            // type.
            string[] propertiesToIgnore = new string[] { "LabelType", "MeasureUnits", "AutoSize" };
            SerializeHelper.DeserializeProperties(reader, this,propertiesToIgnore);
        }

        void IXmlSerializable.WriteXml(XmlWriter writer)
        {
            SerializeHelper.SerializeProperties(writer, this);
        }
        #endregion

        /// <summary>
        /// The pen and brush are GDI+ objects owned by this control, so they are released only on
        /// explicit disposal; the base disposal runs on both paths.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.components != null)
                {
                    this.components.Dispose();
                }
                if (this.m_pnUnderscorePen != null)
                {
                    this.m_pnUnderscorePen.Dispose();
                }
                if (this.m_brTextBrush != null)
                {
                    this.m_brTextBrush.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Vertical placement applies to every type. For example, with a display height of 40 and a
        /// text height of 15, middle alignment gives Y = 25 / 2 = 12 by integer division.
        /// </summary>
        private void DoLayout()
        {
            Rectangle displayRectangle = this.DisplayRectangle;
            if (((this.TextAlignment == ContentAlignment.BottomCenter) || (this.TextAlignment == ContentAlignment.BottomLeft)) || (this.TextAlignment == ContentAlignment.BottomRight))
            {
                this.m_rectTextRectangle.Y = displayRectangle.Bottom - this.m_rectTextRectangle.Height;
            }
            else if (((this.TextAlignment == ContentAlignment.MiddleCenter) || (this.TextAlignment == ContentAlignment.MiddleLeft)) || (this.TextAlignment == ContentAlignment.MiddleRight))
            {
                this.m_rectTextRectangle.Y = (displayRectangle.Height - this.m_rectTextRectangle.Height) / 2;
            }
            else
            {
                this.m_rectTextRectangle.Y = displayRectangle.Top;
            }
            // Unset labels always stay left-aligned, which leaves room on the right for the
            // underscore. Centering gives X = (100 - 41) / 2 = 29 for a width of 100 and a text
            // width of 41.
            if (this.m_eltLabelType != ESCSLabelType.scsNotSet)
            {
                if (((this.TextAlignment == ContentAlignment.BottomCenter) || (this.TextAlignment == ContentAlignment.MiddleCenter)) || (this.TextAlignment == ContentAlignment.TopCenter))
                {
                    this.m_rectTextRectangle.X = (displayRectangle.Width - this.m_rectTextRectangle.Width) / 2;
                }
                else if (((this.TextAlignment == ContentAlignment.BottomRight) || (this.TextAlignment == ContentAlignment.MiddleRight)) || (this.TextAlignment == ContentAlignment.TopRight))
                {
                    this.m_rectTextRectangle.X = displayRectangle.Right - this.m_rectTextRectangle.Width;
                }
                else
                {
                    this.m_rectTextRectangle.X = displayRectangle.X;
                }
            }
            else
            {
                this.m_rectTextRectangle.X = displayRectangle.X;
            }
            base.Invalidate();
        }

        /// <summary>
        /// Sets padding of 1 on each side, font-based scaling, AutoSize and an initial size while
        /// layout is suspended; AutoSize goes through the override, which changes it only for set
        /// label types.
        /// </summary>
        private void InitializeComponent()
        {
            base.SuspendLayout();
            base.Padding = new Padding(1, 1, 1, 1);
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            base.Name = "CLabelControl";
            this.Size = new Size(0x42, 15);
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        /// <summary>
        /// Returns where SetDisplayText should cut a line so that it fits the control width,
        /// measuring each prefix plus 2 pixels. Because the loop measures before incrementing, the
        /// first failing prefix of k characters leaves length at k+1, which is then stepped back to
        /// k. Example: for "hello world again", if 9 characters are too wide, the cut is "hello
        /// wor", and the last space gives 5.
        /// </summary>
        private int NumCharsThatFit(string line)
        {
            if (line == string.Empty)
            {
                return 0;
            }
            int length = 1;
            Graphics graphics = base.CreateGraphics();
            Size empty = new Size(base.Width, 0x7fffffff);
            empty = Size.Add(graphics.MeasureString(line.Substring(0, length), this.Font).ToSize(), new Size(2, 2));
            while ((empty.Width <= base.Width) && (length < line.Length))
            {
                empty = Size.Add(graphics.MeasureString(line.Substring(0, length++), this.Font).ToSize(), new Size(2, 2));
            }
            if (length != line.Length)
            {
                length--;
            }
            else if (line.Substring(length - 1, 1) != " ")
            {
                return length;
            }
            line = line.Substring(0, length);
            // Without a space, the cut falls at the character count itself.
            if (line.LastIndexOf(' ') == -1)
            {
                return length;
            }
            return line.LastIndexOf(' ');
        }

        /// <summary>
        /// The dashed design border colour follows BackColor.
        /// </summary>
        protected override void OnBackColorChanged(EventArgs e)
        {
            base.OnBackColorChanged(e);
            this.SetBorderColor();
        }

        protected override void OnDesignValueChanged()
        {
            this.SetDisplayText();
            base.OnDesignValueChanged();
        }

        /// <summary>
        /// A change of ExtraInfo refetches the values through the type-specific dispatch in
        /// GetValues.
        /// </summary>
        protected override void OnExtraInfoChanged()
        {
            this.GetValues();
        }

        /// <summary>
        /// Remeasuring the text also resizes the control and lays it out again.
        /// </summary>
        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            this.SetTextRectangle(this.m_sDisplayText, this.Font);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // NoWrap means line breaks come only from the CRLFs that SetDisplayText inserts.
            StringFormat format = new StringFormat(StringFormatFlags.FitBlackBox | StringFormatFlags.NoWrap);
            if (base.DesignMode)
            {
                ControlPaint.DrawBorder(e.Graphics, base.ClientRectangle, this.m_clrBorderColor, ButtonBorderStyle.Dashed);
            }
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
            // Clipping to DisplayRectangle keeps the text and the underscore out of the padding.
            e.Graphics.Clip = new Region(base.DisplayRectangle);
            e.Graphics.DrawString(this.DisplayText, this.Font, Brushes.Black, this.m_rectTextRectangle, format);
            if (this.m_eltLabelType == ESCSLabelType.scsNotSet)
            {
                // The underscore starts at the bottom-right corner of the text, and its thickness
                // comes from the pen width set in SetUnderscoreParams.
                e.Graphics.DrawLine(this.m_pnUnderscorePen, new Point(this.m_rectTextRectangle.Right, this.m_rectTextRectangle.Bottom), new Point(this.m_rectTextRectangle.Right + this.m_szUnderscoreSize.Width, this.m_rectTextRectangle.Bottom));
            }
            base.OnPaint(e);
        }

        /// <summary>
        /// The name feeds the design value and, in design mode with empty Text, the label part as
        /// well.
        /// </summary>
        protected override void OnRename()
        {
            base.OnRename();
            this.SetDesignModeValue();
            this.SetDisplayText();
        }

        /// <summary>
        /// The underscore length depends on the display width, so it is recomputed before sizing
        /// and layout. For auto-size labels, SetSize then resets Size to fit the text.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            if (this.m_eltLabelType == ESCSLabelType.scsNotSet)
            {
                this.SetUnderscoreParams();
            }
            this.SetSize();
            this.DoLayout();
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            this.SetDesignModeValue();
            // In design mode the text is not rebuilt here; the Text setter rebuilds it whenever
            // the text actually changes.
            if (!base.DesignMode)
            {
                this.SetDisplayText();
            }
        }

        /// <summary>
        /// Rebuilds the text before the base call, so that anything the base runs sees the new
        /// DisplayText.
        /// </summary>
        protected override void OnValueChanged(EventArgs e)
        {
            this.SetDisplayText();
            base.OnValueChanged(e);
        }

        /// <summary>
        /// Unset labels turn AutoSize off so that a fixed width can hold the underscore. Only
        /// scsPopDBLabel keeps IterateOnDataAccess; every other type clears it.
        /// </summary>
        public void SetLabelType(ESCSLabelType labelType)
        {
            if (labelType != this.m_eltLabelType)
            {
                this.m_eltLabelType = labelType;
                if (labelType == ESCSLabelType.scsNotSet)
                {
                    base.AutoSize = false;
                    this.DesignValue = string.Empty;
                }
                else
                {
                    base.AutoSize = true;
                    this.SetDesignModeValue();
                }
                if (labelType != ESCSLabelType.scsPopDBLabel)
                {
                    base.IterateOnDataAccess = false;
                }
                this.SetDisplayText();
                this.SetDataCategoryState();
                this.SetIterationOrderValue();
            }
        }

        /// <summary>
        /// Locks the data properties by type. Example: scsPopDBLabel with a DataSource gives false,
        /// false, true, false, so everything stays editable except SynchronizeOnFill. Without a
        /// DataSource, every property except DataSource is read-only.
        /// </summary>
        protected override void SetDataCategoryState()
        {
            bool flag = (this.m_eltLabelType != ESCSLabelType.scsUserDBLabel) && (this.m_eltLabelType != ESCSLabelType.scsPopDBLabel);
            bool flag2 = flag || (this.DataSource == null);
            bool flag3 = flag2 || (this.m_eltLabelType != ESCSLabelType.scsUserDBLabel);
            bool flag4 = flag2 || (this.m_eltLabelType != ESCSLabelType.scsPopDBLabel);
            base.SetPropertyReadOnlyState("DataSource", flag);
            base.SetPropertyReadOnlyState("DisplayMember", flag2);
            base.SetPropertyReadOnlyState("SynchronizeOnFill", flag3);
            base.SetPropertyReadOnlyState("IterateOnDataAccess", flag4);
            base.SetPropertyReadOnlyState("IterationOrderValue", flag4);
            base.SetPropertyReadOnlyState("FormatString", flag4);
        }

        private void SetBorderColor()
        {
            if (this.BackColor.GetBrightness() < 0.5)
            {
                this.m_clrBorderColor = ControlPaint.Light(this.BackColor);
            }
            else
            {
                this.m_clrBorderColor = ControlPaint.Dark(this.BackColor);
            }
        }

        /// <summary>
        /// Set label types show their own name as a placeholder value in the designer.
        /// </summary>
        private void SetDesignModeValue()
        {
            if (this.m_eltLabelType == ESCSLabelType.scsNotSet)
            {
                this.DesignValue = string.Empty;
            }
            else
            {
                this.DesignValue = base.Name;
            }
        }

        /// <summary>
        /// The label part is Text or, in design mode for set types, Name. The value part is
        /// DesignValue in design mode and Value otherwise. Example: "Date", ": " and "today" give
        /// "Date: today"; an empty label part leaves only the value.
        /// </summary>
        private void SetDisplayText()
        {
            string t = string.Empty;
            if (!string.IsNullOrEmpty(Text))
            {
                t = Text;
            }
            else if (DesignMode && this.m_eltLabelType != ESCSLabelType.scsNotSet)
            {
                t = Name;
            }

            string str2 = DesignMode ? DesignValue : Value;
            if (string.IsNullOrEmpty(t))
            {
                this.m_sDisplayText = str2;
            }
            else
            {
                this.m_sDisplayText = t + this.TextValueSeparator + str2;
            }
            // Wrapping runs only for fixed-size, set-type labels with WordWrap on. Each CRLF line
            // is trimmed and cut repeatedly at NumCharsThatFit. When there is more than one
            // original line, each one, including the last, gets a CRLF, so "a\r\nb" becomes
            // "a\r\nb\r\n".
            if (!this.AutoSize && (m_eltLabelType != ESCSLabelType.scsNotSet)&& this.WordWrap)
            {
                string[] strArray = (Regex.Split(this.m_sDisplayText, "\r\n"));
                if (strArray.Length > 0)
                {
                    string str3 = string.Empty;
                    foreach (string str4 in strArray)
                    {
                        string str5 = str4.Trim();
                        int num = NumCharsThatFit(str5);
                        while (num != str5.Length)
                        {
                            str3 = str3 + str5.Substring(0, num) + "\r\n";
                            // Skips the character at the cut, which is the space that
                            // NumCharsThatFit found.
                            str5 = str5.Substring(num + 1, str5.Length - num - 1);
                            num = NumCharsThatFit(str5);
                        }
                        if (strArray.Length != 1)
                        {
                            str3 = str3 + str5 + "\r\n";
                        }
                        else
                        {
                            str3 = str3 + str5;
                        }
                    }
                    this.m_sDisplayText = str3;
                }
            }
            this.SetTextRectangle(this.DisplayText, this.Font);
        }

        /// <summary>
        /// Example: a 64x17 text rectangle with padding of 1 on each side gives a 66x19 control.
        /// </summary>
        private void SetSize()
        {
            if (base.AutoSize)
            {
                base.Size = new Size(this.m_rectTextRectangle.Width + base.Padding.Horizontal, this.m_rectTextRectangle.Height + base.Padding.Vertical);
            }
        }

        /// <summary>
        /// Empty text is measured as "|" to get one line's height, but its width is forced to 2.
        /// The 2-pixel margin matches the one used in NumCharsThatFit.
        /// </summary>
        private void SetTextRectangle(string text, Font font)
        {
            Graphics graphics = this.CreateGraphics();
            bool flag = false;
            if (string.IsNullOrEmpty(text))
            {
                text = "|";
                flag = true;
            }
            this.m_rectTextRectangle = new Rectangle(Point.Empty, Size.Add(Size.Truncate(graphics.MeasureString(text, font)), new Size(2, 2)));
            if (flag)
            {
                this.m_rectTextRectangle.Width = 2;
            }
            this.SetSize();
            this.SetUnderscoreParams();
            this.DoLayout();
        }

        /// <summary>
        /// Length is the display width minus the text width, the underscore glyph height and 2. For
        /// example, 200 - 50 - 15 - 2 = 133, drawn 15 pixels thick.
        /// </summary>
        private void SetUnderscoreParams()
        {
            if (this.m_eltLabelType == ESCSLabelType.scsNotSet)
            {
                Size size = CUtils.MeasureString("_", this.Font, true);
                this.m_szUnderscoreSize = new Size((this.DisplayRectangle.Width - this.m_rectTextRectangle.Width) - size.Height - 2, size.Height);
                if (this.m_pnUnderscorePen != null)
                {
                    this.m_pnUnderscorePen.Width = size.Height;
                }
            }
        }

        [Browsable(false), XmlIgnore]
        public string DisplayText
        {
            get { return this.m_sDisplayText; }
        }

        /// <summary>
        /// Leaving the designer (User mode) or joining it changes DesignMode, so the shown text
        /// switches between the design value and the value.
        /// </summary>
        public override ISite Site
        {
            get { return base.Site; }
            set
            {
                base.Site = value;
                // Skipped during teardown because SetDisplayText measures with CreateGraphics,
                // which a disposed control cannot do.
                if (!this.Disposing && !this.IsDisposed)
                    this.SetDisplayText();
            }
        }

        [Category("Appearance")]
        [Browsable(true)]
        [DefaultValue(": ")]
        public string TextValueSeparator
        {
            get{return this.m_sTextValueSeparator;}
            // A null separator is stored as empty, so the label and value are then joined with
            // nothing between them.
            set
            {
                if (this.m_sTextValueSeparator != value)
                {
                    if (value == null)
                    {
                        m_sTextValueSeparator = string.Empty;
                    }
                    else
                    {
                        m_sTextValueSeparator = value;
                    }
                    this.SetDesignModeValue();
                    this.SetDisplayText();
                    base.OnPropertyChanged(new PropertyChangedEventArgs("TextValueSeparator"));
                }
            }
        }

        [Category("Appearance"), Browsable(true), DefaultValue(ContentAlignment.TopLeft), TypeConverter(typeof(EnumTypeConverterEx))]
        public ContentAlignment TextAlignment
        {
            get {return this.m_algnAlignment;}
            // Only relayout is needed, because alignment does not change the size; horizontal
            // alignment is ignored for scsNotSet.
            set
            {
                if (this.m_algnAlignment != value)
                {
                    this.m_algnAlignment = value;
                    this.DoLayout();
                    base.OnPropertyChanged(new PropertyChangedEventArgs("TextAlignment"));
                }
            }
        }

        [Category("Appearance"), Browsable(true)]
        public bool WordWrap
        {
            get {return this.m_bWordWrap;}
            // Only stores the flag; the new setting takes effect the next time SetDisplayText
            // runs.
            set
            {
                if (this.m_bWordWrap != value)
                {
                    this.m_bWordWrap = value;
                }
            }
        }

        [Category("CoversheetFieldData"), Browsable(true)]
        public ESCSLabelType LabelType
        {
            get {return this.m_eltLabelType;}
            // Every assignment goes through SetLabelType, so setting the property has the same
            // side effects as calling it directly.
            private set{this.SetLabelType(value);}
        }

        public override bool AutoSize
        {
            get{return base.AutoSize;}
            // For scsNotSet the base AutoSize is left unchanged; when AutoSize ends up true, the
            // size is refitted to the text.
            set
            {
                if (base.AutoSize != value)
                {
                    if (this.m_eltLabelType != ESCSLabelType.scsNotSet)
                    {
                        base.AutoSize = value;
                    }
                    if (base.AutoSize)
                    {
                        this.SetSize();
                    }
                }
            }
        }

        /// <summary>
        /// Only labels filled from the population database can iterate.
        /// </summary>
        internal override bool CanPerformIteration
        {
            get 
            {
                if (LabelType == ESCSLabelType.scsPopDBLabel) 
                { 
                    return true; 
                } 
                return false;
            }
        }

        [Category("CoversheetFieldData"), Browsable(true), XmlIgnore]
        public override ESCSFieldsTypes FieldType
        {
            get {return ESCSFieldsTypes.scsTextLabel;}
        }

        public override string Text
        {
            get
            {
                return base.Text;
            }
            set
            {
                // Rebuilds the display text only when the text actually changes.
                if(base.Text != value)
                {
                    base.Text = value;
                    this.SetDisplayText();
                }
            }
        }

        public override string Value
        {
            // Unset labels always report an empty value, even though the setter stores one, so
            // their display text never shows a value.
            get
            {
                if(this.LabelType == ESCSLabelType.scsNotSet)
                {
                    return string.Empty;
                }
                return base.Value;
            }
            set
            {
                base.Value = value;
            }
        }
    }
}
