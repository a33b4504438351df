using System;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Drawing;
using System.Drawing.Design;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Reflection;
using System.Xml.Serialization;

using Neodynamic.WinControls.BarcodeProfessional;

using BarcodeConfigurator;
using BarcodeConfigurator.BarcodeTypes;

using SimpleCoverSheet.ControlDesigners;
using SimpleCoverSheet.Localization;

using SimpleCoversheet;
using SimpleCoversheet.Controls;
using SimpleCoversheet.Controls.Utils;

namespace SimpleCoverSheet
{
   //
   // Barcode field control for coversheets
   //
   [Serializable]
   [CDisplayName("Barcode")]
   [Designer(typeof(CBarcodeDesigner))]
   [ToolboxBitmap(typeof(CBarcodeControl), "Resources.CBarcodeLabel.bmp")]
   [CCustomClassName("ClassName_CBarcodeControl")]
   public sealed class CBarcodeControl : CCoversheetFieldControl, ISerializable, IDeserializationCallback, IXmlSerializable
   {
      //
      // Backing field for barcode symbology type
      //
      private CBarcodeTypeBase m_cbtbBarcodeType;

      //
      // Backing field for serialization info
      //
      private SerializationInfo m_siSerializationInfo;

      //
      // Backing field for Barcode type
      //
      private ESCSBarcodeType m_ebtBarcodeType;

      //
      // Severalflags for specific situations
      //
      private Boolean m_bResizing, m_bSerializing, m_bLoading;

      //
      // Events fired when view controled properties change
      //
      public EventHandler BarcodeSymbologyChanged;

      private System.ComponentModel.IContainer components;

      public override Color BackColor
      {
         // Colours and font live on the inner barcode control, so this outer control holds no copy
         // of its own. BackColor and ForeColor also force a redraw through ApplyChanges, but Font
         // does not.
         get { return m_bpBarcodeProfessional.BackColor; }

         set
         {
            if (m_bpBarcodeProfessional.BackColor != value)
            {
               m_bpBarcodeProfessional.BackColor = value;
               ApplyChanges();
               OnPropertyChanged(new PropertyChangedEventArgs("BackColor"));
            }
         }
      }

      public new Font Font
      {
         get { return m_bpBarcodeProfessional.Font; }

         set
         {
            if (m_bpBarcodeProfessional.Font != value)
            {
               m_bpBarcodeProfessional.Font = value;
               OnPropertyChanged(new PropertyChangedEventArgs("Font"));
            }
         }
      }

      public new Color ForeColor
      {
         get { return m_bpBarcodeProfessional.ForeColor; }

         set
         {
            if (m_bpBarcodeProfessional.ForeColor != value)
            {
               m_bpBarcodeProfessional.ForeColor = value;
               ApplyChanges();
               OnPropertyChanged(new PropertyChangedEventArgs("ForeColor"));
            }
         }
      }

      public override String Text
      {
         get { return base.Text; }

         set
         {
            // The guard tests the current base.Text, not the incoming value. When base.Text is
            // null, the assignment is ignored and neither the barcode text nor the event is
            // updated.
            if (base.Text != null)
            {
               m_bpBarcodeProfessional.Text = value;
               base.Text = value;
               PropertyChangedEventArgs ev = new PropertyChangedEventArgs("Text");
               OnPropertyChanged(ev);
            }
         }
      }

      public override Boolean AutoSize
      {
         get { return base.AutoSize; }

         set
         {
            if (base.AutoSize != value)
            {
               base.AutoSize = value;
               FitControl();
            }
         }
      }

      [Category("CoversheetFieldData")]
      [Browsable(true)]
      [XmlIgnore]
      public override ESCSFieldsTypes FieldType
      {
         get { return ESCSFieldsTypes.scsBarcode; }
      }

      [Category("CoversheetFieldData")]
      [Browsable(true)]
      public ESCSBarcodeType BarcodeType
      {
         get { return m_ebtBarcodeType; }

         private set
         {
            if (m_ebtBarcodeType != value)
            {
               SetBarcodeType(value);
               OnPropertyChanged(new PropertyChangedEventArgs("BarcodeType"));
            }
         }
      }

      public override String Value
      {
         get { return m_bpBarcodeProfessional.Code; }

         set
         {
            // Equality is checked against the barcode's Code, not base.Value, because the getter
            // returns Code. The store goes through base.Value, which makes OnValueChanged copy it
            // back into Code.
            if (value != m_bpBarcodeProfessional.Code)
               base.Value = value;
         }
      }

      //
      // Removeand hideBorderProperties
      //
      [Browsable(false)]
      public new BorderStyle BorderStyle
      {
         get { return base.BorderStyle; }
         set { base.BorderStyle = value; }
      }
      
      internal BarcodeProfessional BarcodeControl
      {
         get { return m_bpBarcodeProfessional; }
      }

      /// <summary>
      /// Only the pop database type iterates through values.
      /// </summary>
      internal override bool CanPerformIteration
      {
         get
         {
            if (BarcodeType == ESCSBarcodeType.scsPopDBBarcode)
               return true;
            return false;
         }
      }

      //
      // Constructors
      //

      /// <summary>
      /// Create a new barcode control without a barcode type set
      /// </summary>
      public CBarcodeControl()
         : this(ESCSBarcodeType.scsNotSet, String.Empty, null, null, false, true)
      {
      }

      /// <summary>
      /// Create a new barcode control with the specified type
      /// </summary>
      /// <param name="barcodeType">Barcode type</param>
      public CBarcodeControl(ESCSBarcodeType barcodeType)
         : this(barcodeType, String.Empty, null, null, false, true)
      {
      }

      public CBarcodeControl(ESCSBarcodeType barcodeType, String name, String value, String eInfo, Boolean cycle, Boolean displayBarcodeName)
      {
         if (name == null)
            throw new ArgumentNullException(SimpleCoverSheet.Localization.Localizer.Error_CannotSetCoversheetControlNameToNull);

         //
         // Required for Windows Form Designer support
         //
         InitializeComponent();

         //
         // Use some fancy double buffering to prevent flicker
         //
         SetStyle(ControlStyles.UserPaint, true);
         SetStyle(ControlStyles.AllPaintingInWmPaint, true);
         SetStyle(ControlStyles.DoubleBuffer, true);

         // This picks defaults for the symbology the inner control starts with. Afterwards the
         // constructor switches to Code128 and applies that symbology's defaults on top.
         m_cbtbBarcodeType = GetBarcodeSymbologyType(m_bpBarcodeProfessional.Symbology);
         if (m_cbtbBarcodeType != null)            
            m_cbtbBarcodeType.SetDefaultValuesForBarcode(ref m_bpBarcodeProfessional);

         // Runs before Name and Value are set. For scsStaticBarcode, DesignValue is therefore
         // taken from the still-empty Value. For scsNotSet, the field already equals the argument,
         // so nothing in SetBarcodeType runs.
         SetBarcodeType(barcodeType);
         Name = name;

         //
         // Hookup the barcode symbology changed method
         //
         BarcodeSymbologyChanged = new EventHandler(SymbologyChanged);

         //
         // Because we are actually using two controls for a single instance, we can cheat
         // and in the constructor change the symbology to 128 and use the symbologychanged
         // event to update the default values.  This really cuts down on the code.
         //
         m_bpBarcodeProfessional.Symbology = Symbology.Code128;
         // Code128 was set just above, so invoking the handler directly runs the same
         // default-value path a designer symbology change would take. The handler is invoked
         // directly because the assignment alone is not shown to raise BarcodeSymbologyChanged.
         // This must come after SetBarcodeType, because SetDesignTimeValue reads BarcodeType to
         // decide between a dummy value and the static text.
         BarcodeSymbologyChanged.Invoke(null, EventArgs.Empty);

         //
         // Set the value for the barcode
         //
         Value = value;

         //
         // Set the extra information string 
         //
         ExtraInfo = eInfo;

         //
         // Set the cycle flag
         //
         IsCycled = cycle;
      }

      private CBarcodeControl(SerializationInfo si, StreamingContext context)
         : this()
      {
         // The stored info is consumed later in OnDeserialization, once the object graph is
         // complete, and is then cleared.
         m_siSerializationInfo = si;
      }

      #region Public methods

      /// <summary>
      /// Retrieves the value from the datasource.  Once called, all local control values will be overwritten.
      /// </summary>
      public override void GetValues()
      {
         // This is the only place a value source is chosen. scsNotSet and any other type fall
         // through and only the base call runs.
         if (
            BarcodeType == ESCSBarcodeType.scsPopDBBarcode ||
            BarcodeType == ESCSBarcodeType.scsUserDBBarcode
            )
            FillFromDatabase();
         else if (
            BarcodeType == ESCSBarcodeType.scsPopTextBarcode ||
            BarcodeType == ESCSBarcodeType.scsUserTextBarcode
            )
            FillFromFile();
         else if (
            BarcodeType == ESCSBarcodeType.scsStaticBarcode ||
            BarcodeType == ESCSBarcodeType.scsUserInputBarcode
            )
            SetSingleValue();

         base.GetValues();
      }

      /// <summary>
      /// Set a barcode control to a particular barcode type.
      /// Barcode type is automatically set at object creation.
      /// scsNotSet is not a valid type.
      /// </summary>
      /// <param name="barcodeType">Barcode type to set</param>
      public void SetBarcodeType(ESCSBarcodeType barcodeType)
      {
         // Assigning the same type again is a no-op. Design value, read-only states and iteration
         // order are recomputed only on a real change.
         if (m_ebtBarcodeType != barcodeType)
         {
            m_ebtBarcodeType = barcodeType;

            //
            // If the barcode type is static (i.e. barcode can not have multiple values)
            // then we set it to the barcode text value.  Otherwise we set if to the default
            // value.
            //
            if (barcodeType == ESCSBarcodeType.scsStaticBarcode)
               DesignValue = Value;
            else
               SetDesignTimeValue(m_bpBarcodeProfessional.Symbology);

            //
            // Set the read only states of the database properties
            //
            SetDataCategoryState();

            // Runs after the read-only states are set, so the iteration order reflects the new
            // type.
            SetIterationOrderValue();
         }
      }

      /// <summary>
      /// Update the designvalue of a static barcode control
      /// </summary>
      public void UpdateStaticBarcodeDesignTimeValue()
      {
         if (m_ebtBarcodeType == ESCSBarcodeType.scsStaticBarcode)
         {
            DesignValue = Value;
         }
      }
      #endregion

      internal void FirePropertyChanged(PropertyChangedEventArgs e)
      {
         OnPropertyChanged(e);
      }

      #region Overridden CCoversheetFieldControl methods

      /// <summary>
      /// Set a border around the control so that people know where the area the barcode control occupies.
      /// </summary>
      /// <param name="e">PaintEventArgs derived from the base control</param>
      protected override void OnPaint(PaintEventArgs e)
      {
         if (DesignMode)
            ControlPaint.DrawBorder(e.Graphics, ClientRectangle, Color.Black, ButtonBorderStyle.Dashed);

         base.OnPaint(e);
      }

      /// <summary>
      /// A change to the extra information can change which value is loaded, so the value is
      /// fetched again.
      /// </summary>
      protected override void OnExtraInfoChanged()
      {
         GetValues();
      }

      /// <summary>
      /// Sets the read only state of the properties in the database category
      /// </summary>
      protected override void SetDataCategoryState()
      {
         //
         // Static barcode values and the actual constructors don't require database properties
         //
         Boolean bDatabasePropertiesReadOnly = (
            m_ebtBarcodeType == ESCSBarcodeType.scsUserDBBarcode ||
            m_ebtBarcodeType == ESCSBarcodeType.scsPopDBBarcode
            ) ? false : true;

         //
         // Database member is only valid if the user has selected a database source
         //
         Boolean bDatabaseMemberReadOnly = bDatabasePropertiesReadOnly;
         if (!bDatabaseMemberReadOnly && DataSource == null)
            bDatabaseMemberReadOnly = true;

         //
         // Sync and iteration properties additionally require a database source and
         // the matching database barcode type.
         //
         Boolean bSynchronizeReadOnly = bDatabaseMemberReadOnly;
         if (!bSynchronizeReadOnly && m_ebtBarcodeType != ESCSBarcodeType.scsUserDBBarcode)
            bSynchronizeReadOnly = true;

         Boolean bIterateReadOnly = bDatabaseMemberReadOnly;
         if (!bIterateReadOnly && m_ebtBarcodeType != ESCSBarcodeType.scsPopDBBarcode)
            bIterateReadOnly = true;

         //
         // Set the read only states for the actual properties
         //
         SetPropertyReadOnlyState("DataSource", bDatabasePropertiesReadOnly);
         SetPropertyReadOnlyState("DisplayMember", bDatabaseMemberReadOnly);
         SetPropertyReadOnlyState("SynchronizeOnFill", bSynchronizeReadOnly);
         SetPropertyReadOnlyState("IterateOnDataAccess", bIterateReadOnly);
         SetPropertyReadOnlyState("IterationOrderValue", bIterateReadOnly);
         SetPropertyReadOnlyState("FormatString", bIterateReadOnly);
      }

      /// <summary>
      /// Override for SetItemsList
      /// </summary>
      /// <param name="items">List of strings to set</param>
      protected override void SetItemsList(IList items)
      {
         base.SetItemsList(items);
      }

      protected override void OnValueChanged(EventArgs e)
      {
         // Keeps the rendered barcode in step with the field value, so Value (which reads Code)
         // returns what was just set.
         m_bpBarcodeProfessional.Code = base.Value;
         base.OnValueChanged(e);
      }

      #endregion

      #region Overridden CSimpleLabeControl Methods

      protected override void OnDesignValueChanged()
      {
         // An empty design value is replaced with the symbology's sample, so the designer never
         // renders an empty code.
         if (String.IsNullOrEmpty(DesignValue))
            SetDesignTimeValue(m_bpBarcodeProfessional.Symbology);

         base.OnDesignValueChanged();
         
         // At design time, the sample is pushed into Value so the drawn barcode shows it.
         if (DesignMode)
            Value = DesignValue;
      }

      #endregion
   
      #region Private Methods 

      private void bpBarcodeProfessional_Resize(object sender, EventArgs e)
      {
         // FitControl changes Size, which can resize the inner barcode and raise Resize again. The
         // flag stops that from recursing.
         if (!m_bResizing)
            FitControl();
      }
      
      private void FitControl()
      {
         // Sizing follows the barcode only when layout is allowed and AutoSize is on.
         if (!LayoutAllowed || !AutoSize)
            return;

         m_bResizing = true;

         try
         {
            // Resize to the size of the barcode property + padding.
            Size = m_bpBarcodeProfessional.Size + new Size(Padding.Horizontal, Padding.Vertical);
         }
         finally
         {
            m_bResizing = false;
         }
      }

      /// <summary>
      /// Method called when the barcode symbology changes - sets default property values
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void SymbologyChanged(object sender, EventArgs e)
      {
         // This can be null when no exported type declares this symbology. In that case the
         // default values are skipped, and the design value falls back to "12345".
         m_cbtbBarcodeType = GetBarcodeSymbologyType(m_bpBarcodeProfessional.Symbology);

         // Specify the default value for the barcode to use
         // during design time based on the selected symbology.
         SetDesignTimeValue(m_bpBarcodeProfessional.Symbology);

         if (m_cbtbBarcodeType != null) 
            m_cbtbBarcodeType.SetDefaultValuesForBarcode(ref m_bpBarcodeProfessional);
      }

      private void SetDesignTimeValue(Symbology barcodeSymbology)
      {
         //
         // Static barcode use their known text for their design value.
         // Everything else uses a dummy value specified in the 
         // CBarcodeTypeDummyValueAttribute
         //
         if (BarcodeType != ESCSBarcodeType.scsStaticBarcode)
         {
            // This is the fallback sample when there is no matching type or it has no dummy-value
            // attribute. Exactly one attribute is required. Zero or several attributes keep the
            // fallback.
            String sDummy = "12345";                                   
            if (m_cbtbBarcodeType != null)
            {
               try
               {
                  Object[] attrs = m_cbtbBarcodeType.GetType().GetCustomAttributes(typeof(CBarcodeTypeDummyValueAttribute), false);
                  if (attrs.Length == 1)
                  {
                     CBarcodeTypeDummyValueAttribute attr = attrs[0] as CBarcodeTypeDummyValueAttribute;
                     if (attr != null)
                        sDummy = attr.DummyValue;
                  }
               }
               catch (Exception ex)
               {
                  // this should never happen unless things get reorganized
                  ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex)); 
               }
            }
            DesignValue = sDummy;
         }
      }

      /// <summary>
      /// Forces the barcode to update whenever properties are set during runtime by briefly
      /// switching the bar color to a different value and then restoring the original.
      /// </summary>
      private void ApplyChanges()
      {
         Color cWhite = Color.FromArgb(255, 255, 255);

         Color cBak = m_bpBarcodeProfessional.BarColor;
         if (cBak == cWhite)
            cWhite = Color.FromArgb(0, 0, 0);

         // Setting BarColor to a different colour and back forces the barcode to redraw with
         // properties set at runtime. The temporary colour is white, or black when the bar colour
         // is already white, so the first assignment is always a real change.
         m_bpBarcodeProfessional.BarColor = cWhite;
         m_bpBarcodeProfessional.BarColor = cBak;
      }

      /// <summary>
      /// Types are searched in the assembly that defines CBarcodeTypeBase. The first exported type
      /// whose single CBarcodeTypeAttribute matches the symbology is chosen. Each call builds a new
      /// instance through Activator, so every matching type needs a public parameterless
      /// constructor and must derive from CBarcodeTypeBase, or the cast throws.
      /// </summary>
      private CBarcodeTypeBase GetBarcodeSymbologyType(Symbology barcodeSymbology)
      {
         Assembly currentAssembly = typeof(CBarcodeTypeBase).Assembly;

         CBarcodeTypeBase rv = null;

         //
         // Enumerate through the assemblies attributes looking for the
         // symbology maching the specified symbology argument
         //
         Type[] alTypes = currentAssembly.GetExportedTypes();
         foreach (Type t in alTypes)
         {
            object[] objs = t.GetCustomAttributes(typeof(CBarcodeTypeAttribute), false);
            if (objs.Length == 1)
            {
               CBarcodeTypeAttribute attr = objs[0] as CBarcodeTypeAttribute;
               if (attr != null && attr.Symbology == barcodeSymbology)
               {
                  rv = (CBarcodeTypeBase)Activator.CreateInstance(t);
                  break;
               }
            }
         }

         return rv;
      }

      #endregion

      #region IDeserializationCallback Members

      /// <summary>
      /// Properties are applied only here, after the constructor has run with its defaults, so the
      /// saved values overwrite them.
      /// </summary>
      void IDeserializationCallback.OnDeserialization(Object sender)
      {
         //
         // Use the binary serialization helper singleton to deserialize the barcode properties
         //
         Utils.CBinarySerializeHelper.DeserializeObjectProperties(this, m_siSerializationInfo);
         m_siSerializationInfo = null;
       }

      #endregion

      #region ISerializable Members

      [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
      void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
      {
         Utils.CBinarySerializeHelper.GetObjectData(this, info);
      }

      #endregion

      #region IXmlSerializable Members

      System.Xml.Schema.XmlSchema IXmlSerializable.GetSchema()
      {
         return null;
      }

      void IXmlSerializable.ReadXml(System.Xml.XmlReader reader)
      {
         m_bLoading = true;

         //
         // Call our generic serializer to load in our control
         //
         SerializeHelper.DeserializeProperties(reader, this, "BarcodeProfessional", new string[] { "Value", "MeasureUnits", "BarcodeType" });

         // Call our our specialized barcode serializer to load
         // in the barcode control
         //
         SerializeHelper.DeserializeBarcodeProfessional(reader, m_bpBarcodeProfessional);

         m_bLoading = false;
      }

      void IXmlSerializable.WriteXml(System.Xml.XmlWriter writer)
      {
         //
         // Call our generic serializer to serialme the base class properties,
         // then the barcode control.
         //
         SerializeHelper.SerializeProperties(writer, this);
         // Written after the control properties, matching the order ReadXml consumes them.
         m_bpBarcodeProfessional.WriteXml(writer);
      }
      #endregion


      #region Component Designer generated code

      /// <summary>
      /// Clean up any resources being used.
      /// </summary>
      protected override void Dispose(Boolean disposing)
      {
         if (disposing && components != null)
         {
            components.Dispose();
         }
         base.Dispose(disposing);
      }

      /// <summary>
      /// Required method for Designer support - do not modify
      /// the contents of this method with the code editor.
      /// </summary>
      private void InitializeComponent()
      {


         this.SuspendLayout();

         // --------------------------------------
         // Configure the barcode control
         // --------------------------------------

         m_bpBarcodeProfessional = new CFixedBarcode();
         this.m_pnlBarcodeHoldingPanel = new System.Windows.Forms.Panel();
         this.m_bpBarcodeProfessional.BorderWidth = 0;
         this.m_bpBarcodeProfessional.AutoSize = true;
         this.m_bpBarcodeProfessional.BorderStyle = Border3DStyle.Adjust;
         this.m_bpBarcodeProfessional.Resize += new System.EventHandler(this.bpBarcodeProfessional_Resize);
         this.m_bpBarcodeProfessional.MouseClick += new System.Windows.Forms.MouseEventHandler(this.m_bpBarcodeProfessional_MouseClick);


         // --------------------------------------
         // Configure the control (this control)
         // --------------------------------------
         this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.Controls.Add(this.m_pnlBarcodeHoldingPanel);
         this.m_pnlBarcodeHoldingPanel.Dock = DockStyle.Fill;
         this.m_pnlBarcodeHoldingPanel.Controls.Add(this.m_bpBarcodeProfessional);
         this.Name = "Barcode";
         this.Padding = new Padding(1, 1, 1, 1);
         this.ResumeLayout(false);
         this.PerformLayout();

      }

      #endregion

      private CFixedBarcode m_bpBarcodeProfessional;

      private void m_bpBarcodeProfessional_MouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
      {
         if (e.Button == MouseButtons.Right)
         {
            try
            {
               ContextMenuStrip cms = new ContextMenuStrip();
               ToolStripMenuItem miCopyToClipboard = new ToolStripMenuItem();
               miCopyToClipboard.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText;
               miCopyToClipboard.Text = "Copy To Clipboard";
               miCopyToClipboard.Image = Properties.Resources.clipboard_paste_image;
               miCopyToClipboard.Click += new EventHandler(CopyToClipboard);
               cms.Items.Add(miCopyToClipboard);

               // The menu is built anew on each right-click.
               cms.Show(this, e.X, e.Y);
            }
            catch { }
         }
      }

      private void CopyToClipboard(object sender, EventArgs e)
      {
         try
         {
            // The image covers the whole control, including padding and the design-time dashed
            // border.
            Bitmap img = new Bitmap(this.Width, this.Height);
            this.DrawToBitmap(img, new Rectangle(Point.Empty, img.Size));
            DataObject data = new DataObject();
            data.SetData(DataFormats.Bitmap, img);
            // Failures while setting the clipboard, such as the clipboard being held by another
            // process, are swallowed so a right-click copy never throws.
            Clipboard.SetDataObject(data);
         }
         catch { }
      }

      private Panel m_pnlBarcodeHoldingPanel;
   }
}
