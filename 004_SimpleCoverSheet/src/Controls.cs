/*
 * Provides the Windows Forms wizard that inserts or edits a label or barcode field on a cover
 * sheet, plus two pages used when adding a data connection. frmAddItemWizard builds a fixed list
 * of pages and starts at a label-type or barcode-type page. Once a type is chosen,
 * CreatePagesSequence extends the page sequence, and SetSourceData writes the collected Hashtable
 * values onto the field control. CWizardPage10 and CWizardPage15 share one pattern: SetPageValues
 * stores the caller's connection Hashtable, IsPageValid checks the inputs, and GetPageValues
 * writes the edited values back into that same Hashtable. SetPageValues must therefore run before
 * the other two.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using Neodynamic.WinControls.BarcodeProfessional;

using SimpleCoversheet.Controls;
using SimpleCoversheet.Controls.Utils;

using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
  /// <summary>
  /// Wizard for a single cover sheet field; the base class drives page navigation, while this class
  /// chooses which pages follow and how collected data is applied to the control.
  /// </summary>
  public class frmAddItemWizard : frmWizardBase
  {
    private System.ComponentModel.IContainer components;

    public frmAddItemWizard()
    {
      InitializeComponent();
    }

    /// <summary>
    /// In InsertMode fieldControl may be null, and a new label control becomes the wizard object;
    /// EditControl and PreparedMode need an existing control and throw without one.
    /// </summary>
    public frmAddItemWizard(IDesignerHost designerHost, CCoversheetFieldControl fieldControl, ESCSWizardMode mode) :
      base(designerHost, fieldControl, mode)
    {
      #region Input Parameter validation
      if (fieldControl == null &&
          (mode == ESCSWizardMode.EditControl || mode == ESCSWizardMode.PreparedMode))
        throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "fieldControl"));
      #endregion

      InitializeComponent();

      // logocs.ico in the startup folder wins over Logo.ico; if neither file exists, the form
      // keeps its default icon.
      if (System.IO.File.Exists(System.Windows.Forms.Application.StartupPath + "\\logocs.ico"))
        this.Icon = new System.Drawing.Icon(System.Windows.Forms.Application.StartupPath + "\\logocs.ico");
      else if (System.IO.File.Exists(System.Windows.Forms.Application.StartupPath + "\\Logo.ico"))
        this.Icon = new System.Drawing.Icon(System.Windows.Forms.Application.StartupPath + "\\Logo.ico");

      //Every new created wizard will be a label wizard by default
      if (fieldControl == null)
        WizardObject = new CLabelControl();


      #region Wizard initialization
      // The position of each page in this array matters: the sequencing code below refers to pages
      // by index in Pages, so inserting or reordering entries shifts every later index.
      CWizardPageBase[] wizardPages = new CWizardPageBase[]
        {
          new CWizardPage1(this, false),
          new CWizardPage2(this, false),
          new CWizardPage3Base(this, true),
          new CWizardPage3_Populated(this, true),
          new CWizardPage3_Selected(this, true),
          new CWizardPage3_UserInput(this, true),
          new CWizardPage4_Populated(this, true),
          new CWizardPage4_Selected(this, true),
          new CWizardPage5(this, false),
          new CWizardPage6_Populated(this, true),
          new CWizardPage6_Selected(this, true),
          new CWizardPage6_Static(this, true), 
          new CWizardPage6_UserInput(this, true),
          new CWizardPage7_Populated(this, true),
          new CWizardPage7_Selected(this, true),
          new CWizardPage8(this, false)
        };

      InitializeWizard(SimpleCoverSheet.Properties.Resources.data_connection, wizardPages, mode);
      #endregion

      #region Set caption for finish button
      // Names of the field control properties the wizard may change; the LabelType or BarcodeType
      // entry is added below, depending on the kind of field.
      List<string> editableProperties = new List<string>(
        new string[] 
          {
            "FillType",
            "ExtraInfo",
            "IterateOnDataAccess",
            "IterationOrderValue",
            "FormatString",
            "Name",
            "DisplayMember",
            "FieldType",
            "MultipleFields",
            "Delimiter",
            "FilterField",
            "FilterUnique",
            "Text",
            "Value",
            "IsCycled",
            "DataSource"
          }
        );

      CWizardPageBase[] sequencePages = null;

      // A null control counts as a label because the constructor has just created a CLabelControl
      // for it, so labels start at page index 2 and barcodes at index 9, the same numbers
      // CreatePagesSequence branches on.
      if (fieldControl == null || fieldControl.FieldType == ESCSFieldsTypes.scsLabel)
      {
        this.ProtectedProperties.Add("LabelType");
        editableProperties.Add("LabelType");
        sequencePages = new CWizardPageBase[] { Pages[2] };
        this.Text = (this.WizardMode == ESCSWizardMode.InsertMode) ? Localizer.InsertLabelWizard : Localizer.UpdateLabelWizard;
      }
      else
      {
        this.ProtectedProperties.Add("BarcodeType");
        editableProperties.Add("BarcodeType");
        sequencePages = new CWizardPageBase[] { Pages[9] };
        this.Text = (this.WizardMode == ESCSWizardMode.InsertMode) ? Localizer.InsertBarcodeWizard : Localizer.UpdateBarcodeWizard;
      }

      this.PropertiesForEdit = editableProperties;
      #endregion

      // The sequence has to be set before the first page is activated, because activation uses the
      // page from that sequence.
      SetPagesSequence(sequencePages);
      ActivateFirstDesignerPage(sequencePages[0]);

      #region If Prepared Mode
      // In PreparedMode the type-selection page is activated and then dropped from the sequence,
      // so the user does not pick the label or barcode type again.
      if (mode == ESCSWizardMode.PreparedMode)
        RemovePageFromSequence(sequencePages[0]);
      #endregion
    }

    /// <summary>
    /// Clears data-binding properties only while the active page is exactly CWizardPage2 or
    /// CWizardPage5; GetType equality means subclasses of those pages do not match, and on any
    /// other page nothing is reset.
    /// </summary>
    public override void ResetData()
    {
      string[] propertiesToReset = null;

      if (ActivePage.GetType() == typeof(CWizardPage2) || ActivePage.GetType() == typeof(CWizardPage5))
        propertiesToReset = new string[] {"SynchronizeOnFill", "FillType", "ExtraInfo", "IsCycled", "IterateOnDataAccess", "IterationOrderValue", "FormatString", "FilterField", "FilterUnique", "DataSource", "DisplayMember" };
      
      if (propertiesToReset != null)
        ResetData(propertiesToReset);
    }

    /// <summary>
    /// Gives the next free iteration order for a binding source: the current maximum plus one, for
    /// example 4 gives 5; with no numbering service it always returns 1.
    /// </summary>
    public int GetNextIterationOrderValue(CBindingSource bindingSource)
    {
      if (base.IterationNumberingService != null)
        return this.IterationNumberingService.GetMaxIterationValue(bindingSource) + 1;
      else
        return 1;
    }

    /// <summary>
    /// Only page numbers 2 and 9, the label and barcode type pages, rebuild the following sequence;
    /// any other number leaves it unchanged.
    /// </summary>
    internal override void CreatePagesSequence(int pageNumber)
    {
      if (pageNumber == 2)
        CreateAfterPage2Sequence();
      else if (pageNumber == 9)
        CreateAfterPage9Sequence();
    }

    /// <summary>
    /// Applies wizard data to the field control and returns the base result; any exception inside
    /// the try block is reported through ExceptionProcessor and the method returns false.
    /// </summary>
    protected override bool SetSourceData(object sourceObject, Hashtable sourceData, string[] protectedProerties)
    {
      bool result = false;

      #region Input Parameter Validation
      if (sourceObject == null)
        throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "sourceObject"));

      if (sourceObject == null)
        throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "sourceData"));
      #endregion

      // A null list is treated as no protected properties, so the Array.IndexOf checks below work
      // on an empty array.
      if (protectedProerties == null)
        protectedProerties = new string[0];

      string labelGroupTypeProperty = string.Empty;

      try
      {
        CCoversheetFieldControl fieldControl = sourceObject as CCoversheetFieldControl;

        if (fieldControl == null)
          throw new ArgumentException(string.Format(Localizer.Error_ExpectedObjectOfType, "CCoversheetFieldControl"));

        // Hashtable returns null for a missing key, so labelValue may be null, and the as cast
        // also gives null for a non-string value.
        string labelValue = sourceData["Value"] as string;

        // In InsertMode the value is always copied; in EditControl mode it is copied only for
        // static labels and barcodes, further down.
        if (WizardMode == ESCSWizardMode.InsertMode)
          SetValueProperty(fieldControl, labelValue);

        if (fieldControl.FieldType == ESCSFieldsTypes.scsBarcode)
        {
          if (!sourceData.Contains("BarcodeType"))
            throw new ArgumentException("Invalid source data.");

          // The type is changed only when BarcodeType is not protected; when it is protected the
          // control keeps its current barcode type.
          if (Array.IndexOf(protectedProerties, "BarcodeType") == -1)
          {
            CBarcodeControl barcodeControl = sourceObject as CBarcodeControl;

            if (barcodeControl == null)
              throw new InvalidOperationException(string.Format(Localizer.Error_ExpectedObjectOfType, typeof(CBarcodeControl).ToString()));

            ESCSBarcodeType barcodeType = (ESCSBarcodeType)sourceData["BarcodeType"];
            ESCSBarcodeType currentBarcodeType = barcodeControl.BarcodeType;

            // A new barcode type invalidates the old binding, so DataSource is cleared and set
            // again further down from sourceData unless it is protected.
            if (barcodeType != currentBarcodeType)
            {
              barcodeControl.SetBarcodeType(barcodeType);
              barcodeControl.DataSource = null;
            }

            // The test uses the type the control had before this call, so an edited static barcode
            // gets its value copied and its design-time display refreshed.
            if (WizardMode == ESCSWizardMode.EditControl && currentBarcodeType == ESCSBarcodeType.scsStaticBarcode)
            {
              SetValueProperty(fieldControl, labelValue);
              barcodeControl.UpdateStaticBarcodeDesignTimeValue();
            }

          }

          labelGroupTypeProperty = "BarcodeType";
        }
        else if (fieldControl.FieldType == ESCSFieldsTypes.scsLabel)
        {
          if (!sourceData.Contains("LabelType"))
            throw new ArgumentException("Invalid source data.");

          if (Array.IndexOf(protectedProerties, "LabelType") == -1)
          {
            CLabelControl labelControl = sourceObject as CLabelControl;

            if (labelControl == null)
              throw new InvalidOperationException(string.Format(Localizer.Error_ExpectedObjectOfType, typeof(CLabelControl).ToString()));

            ESCSLabelType labelType = (ESCSLabelType)sourceData["LabelType"];
            ESCSLabelType currentLabelType = labelControl.LabelType;

            // Same rule as for barcodes: a changed label type drops the existing DataSource
            // binding.
            if (labelType != currentLabelType)
            {
              labelControl.SetLabelType(labelType);
              labelControl.DataSource = null;
            }

            if (WizardMode == ESCSWizardMode.EditControl && currentLabelType == ESCSLabelType.scsStaticLabel)
              SetValueProperty(fieldControl, labelValue);

          }

          labelGroupTypeProperty = "LabelType";
        }

        // DataSource is copied even when the key is absent, in which case the control's DataSource
        // becomes null.
        if (Array.IndexOf(protectedProerties, "DataSource") == -1)
          fieldControl.DataSource = sourceData["DataSource"];

        // Value, DataSource and the type property were already applied above, so they are added to
        // the protected list passed to the base method. Example: protected {"Name"} on a label
        // becomes {"Name","Value","DataSource","LabelType"}.
        string[] pps = new string[protectedProerties.Length + 3];
        protectedProerties.CopyTo(pps, 0);

        string[] p = new string[] { "Value", "DataSource", labelGroupTypeProperty};

        p.CopyTo(pps, protectedProerties.Length);

        result = base.SetSourceData(fieldControl, sourceData, pps);
      }
      catch (Exception e)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, e));
      }

      return result;
    }

    /// <summary>
    /// Assigns only when the value differs, so the Value setter runs only for a real change.
    /// </summary>
    private void SetValueProperty(CCoversheetFieldControl fieldControl, string value)
    {
      if (fieldControl.Value != value)
        fieldControl.Value = value;
    }

    /// <summary>
    /// Picks the pages that follow the label type page from the LabelType stored in
    /// WizardObjectData; both FieldType and LabelType keys must be present and FieldType must be
    /// scsLabel.
    /// </summary>
    private void CreateAfterPage2Sequence()
    {
      if (this.WizardObjectData == null)
        throw new ArgumentNullException(Localizer.FormAddItemWizard_CouldNotSetPageSequenctFieldInfoNotSupplied);

      if (!WizardObjectData.Contains("FieldType") || !WizardObjectData.Contains("LabelType"))
        throw new InvalidOperationException("Invalid wizard object data.");

      if ((ESCSFieldsTypes)WizardObjectData["FieldType"] != ESCSFieldsTypes.scsLabel)
        throw new InvalidOperationException(string.Format(Localizer.Error_ExpectedObjectOfType, "CLabelControl"));

      ESCSLabelType labelType = (ESCSLabelType)WizardObjectData["LabelType"];

      if (labelType == ESCSLabelType.scsStaticLabel)
      {
        // Each branch rebuilds the sequence only when the next page is not already the expected
        // type, so going back and forward with an unchanged type keeps the current sequence.
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage3Base))
          SetPagesSequence(new CWizardPageBase[] { Pages[3] });
      }
      else if (labelType == ESCSLabelType.scsUserInputLabel)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage3_UserInput))
          SetPagesSequence(new CWizardPageBase[] { Pages[6] });
      }
      else if (labelType == ESCSLabelType.scsUserTextLabel)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage4_Selected))
          SetPagesSequence(new CWizardPageBase[] { Pages[8] });
      }
      else if (labelType == ESCSLabelType.scsTextFileLabel)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage4_Populated))
          SetPagesSequence(new CWizardPageBase[] { Pages[7] });
      }
      else if (labelType == ESCSLabelType.scsUserDBLabel)
      {
        // Database-backed label types get a two-page sequence that starts with the page at index
        // 16 before the type-specific page.
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage3_Selected))
          SetPagesSequence(new CWizardPageBase[] { Pages[16], Pages[5] });
      }
      else if (labelType == ESCSLabelType.scsPopDBLabel)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage3_Populated))
          SetPagesSequence(new CWizardPageBase[] {Pages[16], Pages[4] });
      }
    }

    /// <summary>
    /// Barcode counterpart of CreateAfterPage2Sequence: requires FieldType and BarcodeType keys and
    /// FieldType scsBarcode, then chooses the following pages from the barcode type.
    /// </summary>
    private void CreateAfterPage9Sequence()
    {
      if (this.WizardObjectData == null)
        throw new ArgumentNullException(Localizer.FormAddItemWizard_CouldNotSetPageSequenctFieldInfoNotSupplied);

      if (!WizardObjectData.Contains("FieldType") || !WizardObjectData.Contains("BarcodeType"))
        throw new InvalidOperationException("Invalid wizard object data.");

      if ((ESCSFieldsTypes)WizardObjectData["FieldType"] != ESCSFieldsTypes.scsBarcode)
        throw new InvalidOperationException(string.Format(Localizer.Error_ExpectedObjectOfType, "CBarcodeControl"));

      ESCSBarcodeType barcodeType = (ESCSBarcodeType)WizardObjectData["BarcodeType"];

      if (barcodeType == ESCSBarcodeType.scsStaticBarcode)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage6_Static))
          SetPagesSequence(new CWizardPageBase[] { Pages[12] });
      }
      else if (barcodeType == ESCSBarcodeType.scsUserInputBarcode)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage6_UserInput))
          SetPagesSequence(new CWizardPageBase[] { Pages[13] });
      }
      else if (barcodeType == ESCSBarcodeType.scsUserTextBarcode)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage7_Selected))
          SetPagesSequence(new CWizardPageBase[] { Pages[15] });
      }
      else if (barcodeType == ESCSBarcodeType.scsPopTextBarcode)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage7_Populated))
          SetPagesSequence(new CWizardPageBase[] { Pages[14] });
      }
      else if (barcodeType == ESCSBarcodeType.scsPopDBBarcode)
      {
        // The two database barcode types, like the database label types, are preceded by the page
        // at index 16.
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage6_Populated))
          SetPagesSequence(new CWizardPageBase[] { Pages[16], Pages[10] });
      }
      else if (barcodeType == ESCSBarcodeType.scsUserDBBarcode)
      {
        if (this.NextPage == null || this.NextPage.GetType() != typeof(CWizardPage6_Selected))
          SetPagesSequence(new CWizardPageBase[] { Pages[16], Pages[11] });
      }
    }
    
    #region
    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmAddItemWizard));
      ((System.ComponentModel.ISupportInitialize)(this.picTopImage)).BeginInit();
      this.SuspendLayout();
      // 
      // frmAddItemWizard
      // 
        resources.ApplyResources(this, "$this");
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Name = "frmAddItemWizard";
      ((System.ComponentModel.ISupportInitialize)(this.picTopImage)).EndInit();
      this.ResumeLayout(false);

    }
    #endregion
    #endregion
  }

  /// <summary>
  /// Wizard page that asks for an optional ODBC user name and password and tests the resulting
  /// connection before the wizard can continue.
  /// </summary>
  public class CWizardPage10 : CWizardPageBase
  {
    /// <summary>
    /// The Hashtable handed in by SetPageValues; GetPageValues and IsPageValid read and write this
    /// same instance, so they need SetPageValues to have run first.
    /// </summary>
    private Hashtable m_htConnectionData;

    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Label lblP10Password;
    private System.Windows.Forms.Label lblP10UserName;

    public System.Windows.Forms.TextBox txtP10Password;
    public System.Windows.Forms.TextBox txtP10UserName;

    public override Control FirstPageControl
    {
      get { return this.txtP10UserName; }
    }

    public override ContentAlignment PageAlignment
    {
      get { return ContentAlignment.MiddleCenter; }
    }

    /// <summary>
    /// Always true, marking this page as part of template configuration for the base wizard.
    /// </summary>
    public override bool IncludeIntoTemplateConfiguration
    {
      get { return true; }
    }

    public CWizardPage10(Form parentForm, bool isLastPage)
      : base(parentForm, isLastPage)
    {
      this.MainCaption = Localizer.ConfigureODBCDataConnection;
      this.DescriptionCaption = Localizer.OptionallyEnterUsernameAndPassword;

      InitializeComponent();
    }

    /// <summary>
    /// Loads UserId and Password from the connection Hashtable into the text boxes; a null or
    /// non-Hashtable argument is reported through ExceptionProcessor instead of being thrown to the
    /// caller.
    /// </summary>
    public override void SetPageValues(object connectionData)
    {
      try
      {
        #region Input Parameter validation
        if (connectionData == null)
          throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "connectionData"));

        m_htConnectionData = connectionData as Hashtable;

        if (m_htConnectionData == null)
          throw new ArgumentException(string.Format(Localizer.Error_ExpectedObjectOfType, "Hashtable"));
        #endregion

        this.txtP10UserName.Text = (string)m_htConnectionData["UserId"];
        this.txtP10Password.Text = (string)m_htConnectionData["Password"];
      }
      catch (Exception e)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileSettingPageValues, e));
      }
    }

    /// <summary>
    /// Writes the user name trimmed and the password unchanged back into the stored Hashtable and
    /// returns it; if SetPageValues never ran, the error is reported and null is returned.
    /// </summary>
    public override object GetPageValues()
    {
      try
      {
        m_htConnectionData["UserId"] = this.txtP10UserName.Text.Trim();
        m_htConnectionData["Password"] = this.txtP10Password.Text;
      }
      catch (Exception e)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileRetrievingPageValues, e));
      }

      return m_htConnectionData;
    }

    /// <summary>
    /// Returns true only when a test connection with the entered credentials succeeds.
    /// </summary>
    public override bool IsPageValid()
    {
      bool valid = false;

      try
      {
        // A password without a user name is rejected at once; leaving both fields empty is allowed
        // and still goes on to the connection test.
        if (this.txtP10UserName.Text == null || this.txtP10UserName.Text.Trim() == string.Empty)
        {
          if (!string.IsNullOrEmpty(this.txtP10Password.Text))
          {
            ShowInvalidContol(this.txtP10UserName, Localizer.PleaseEnterUserName);
            return false;
          }
        }

        // The stored connection string is rebuilt with UID and PWD replaced by the entered values,
        // and ";Type=scsCustom" is appended before it is passed to TestConnection.
        System.Data.Odbc.OdbcConnectionStringBuilder connectionStringBuilder = new System.Data.Odbc.OdbcConnectionStringBuilder((string)this.m_htConnectionData["ConnectionString"]);
        connectionStringBuilder["UID"] = this.txtP10UserName.Text.Trim();
        connectionStringBuilder["PWD"] = this.txtP10Password.Text;

        valid = TestConnection(connectionStringBuilder.ConnectionString + ";Type=scsCustom");

        if (!valid)
          System.Windows.Forms.MessageBox.Show(Localizer.CouldNotCreateConnectionCheckConnectionParameters,
            SimpleCoverSheetShared.COEMLocalizer.ApplicationCaption,
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning);
      }
      catch (Exception e)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorWhileValidating, e));
      }

      return valid;
    }

    #region
    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing && components != null)
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    public override void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage10));
      this.txtP10Password = new System.Windows.Forms.TextBox();
      this.txtP10UserName = new System.Windows.Forms.TextBox();
      this.lblP10Password = new System.Windows.Forms.Label();
      this.lblP10UserName = new System.Windows.Forms.Label();
      this.SuspendLayout();
      // 
      // txtP10Password
      // 
      this.txtP10Password.AccessibleDescription = null;
      this.txtP10Password.AccessibleName = null;
      resources.ApplyResources(this.txtP10Password, "txtP10Password");
      this.txtP10Password.BackgroundImage = null;
      this.txtP10Password.Font = null;
      this.txtP10Password.Name = "txtP10Password";
      // 
      // txtP10UserName
      // 
      this.txtP10UserName.AccessibleDescription = null;
      this.txtP10UserName.AccessibleName = null;
      resources.ApplyResources(this.txtP10UserName, "txtP10UserName");
      this.txtP10UserName.BackgroundImage = null;
      this.txtP10UserName.Font = null;
      this.txtP10UserName.Name = "txtP10UserName";
      // 
      // lblP10Password
      // 
      this.lblP10Password.AccessibleDescription = null;
      this.lblP10Password.AccessibleName = null;
      resources.ApplyResources(this.lblP10Password, "lblP10Password");
      this.lblP10Password.Font = null;
      this.lblP10Password.Name = "lblP10Password";
      // 
      // lblP10UserName
      // 
      this.lblP10UserName.AccessibleDescription = null;
      this.lblP10UserName.AccessibleName = null;
      resources.ApplyResources(this.lblP10UserName, "lblP10UserName");
      this.lblP10UserName.Font = null;
      this.lblP10UserName.Name = "lblP10UserName";
      // 
      // CWizardPage10
      // 
      this.AccessibleDescription = null;
      this.AccessibleName = null;
      resources.ApplyResources(this, "$this"); 
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.BackgroundImage = null;
      this.Controls.Add(this.txtP10Password);
      this.Controls.Add(this.lblP10UserName);
      this.Controls.Add(this.txtP10UserName);
      this.Controls.Add(this.lblP10Password);
      this.Font = null;
      this.Name = "CWizardPage10";
      this.ResumeLayout(false);
      this.PerformLayout();

    }
    #endregion
    #endregion
  }

  /// <summary>
  /// Final page of the data connection wizard, where the user names the new data source; the name
  /// is checked through the parent frmAddDataConnection.
  /// </summary>
  public class CWizardPage15 : CWizardPageBase
  {
    private Hashtable m_htConnectionData;
    /// <summary>
    /// Set only in SetPageValues, and null when the parent form is not a frmAddDataConnection, so
    /// validation and the live name check rely on that call.
    /// </summary>
    private frmAddDataConnection m_frmParentForm;

    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Label lblP11Name;

    public System.Windows.Forms.TextBox txtP11Name;
    private ErrorProvider epErrorProvider;

    public override Control FirstPageControl
    {
      get { return this.txtP11Name; }
    }

    public CWizardPage15(Form parentForm, bool isLastPage)
      : base(parentForm, isLastPage)
    {
      this.MainCaption = Localizer.CompleteInsertion;
      this.DescriptionCaption = string.Empty;

      InitializeComponent();
    }

    /// <summary>
    /// A missing parent form throws outside the try block, so that error reaches the caller; an
    /// empty name or one rejected by ValidateControlName marks the text box and returns false.
    /// </summary>
    public override bool IsPageValid()
    {
      #region Input validation
      if (this.m_frmParentForm == null)
        throw new InvalidOperationException(string.Format(Localizer.Error_ExpectedObjectOfType, "frmAddItemWizard"));
      #endregion

      bool valid = false;

      try
      {
        string error = string.Empty;

        if (string.IsNullOrEmpty(this.txtP11Name.Text.Trim()))
          ShowInvalidContol(this.txtP11Name, Localizer.PleaseEnterNameForDatasource);
        else if (!this.m_frmParentForm.ValidateControlName(this.txtP11Name.Text.Trim(), out error))
          ShowInvalidContol(this.txtP11Name, error);
        else
          valid = true;
      }
      catch (Exception e)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, e));
      }

      return valid;
    }

    /// <summary>
    /// Stores the trimmed name under "Name" in the shared Hashtable and returns that same
    /// Hashtable.
    /// </summary>
    public override object GetPageValues()
    {
      try
      {
        this.m_htConnectionData["Name"] = this.txtP11Name.Text.Trim();
      }
      catch (Exception e)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileRetrievingPageValues, e));
      }

      return m_htConnectionData;
    }

    /// <summary>
    /// The argument checks throw directly, unlike in CWizardPage10; only loading the name is
    /// wrapped and reported. FitControlSize runs after the text has been set.
    /// </summary>
    public override void SetPageValues(object connectionData)
    {
      #region Input Parameter Validation
      if (connectionData == null)
        throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "connectionData"));

      this.m_htConnectionData = connectionData as Hashtable;

      if (this.m_htConnectionData == null)
        throw new ArgumentException(string.Format(Localizer.Error_ExpectedObjectOfType, "Hashtable"));

      if (this.ParentForm == null)
        throw new ArgumentNullException(Localizer.Error_ParentFormCouldNotBeNull);

      this.m_frmParentForm = this.ParentForm as frmAddDataConnection;
      #endregion

      try
      {
        this.txtP11Name.Text = (string)this.m_htConnectionData["Name"];
      }
      catch (Exception e)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileSettingPageValues, e));
      }

      FitControlSize();
    }

    /// <summary>
    /// Shows the name error next to the text box as the user types and clears it once the name is
    /// accepted; before SetPageValues has run it does nothing.
    /// </summary>
    private void txtP11Name_TextChanged(object sender, EventArgs e)
    {
      string error = string.Empty;

      if (this.m_frmParentForm != null)
      {
        if (!this.m_frmParentForm.ValidateControlName(this.txtP11Name.Text.Trim(), out error))
        {
          this.epErrorProvider.SetError(this.txtP11Name, error);
          return;
        }

        this.epErrorProvider.Clear();
      }
    }

    #region
    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing && components != null)
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
        this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage15));
      this.lblP11Name = new System.Windows.Forms.Label();
      this.txtP11Name = new System.Windows.Forms.TextBox();
      this.epErrorProvider = new System.Windows.Forms.ErrorProvider(this.components);
      ((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).BeginInit();
      this.SuspendLayout();
      // 
      // lblP11Name
      // 
      resources.ApplyResources(this.lblP11Name, "lblP11Name");
      this.lblP11Name.Name = "lblP11Name";
      // 
      // txtP11Name
      // 
      resources.ApplyResources(this.txtP11Name, "txtP11Name");
      this.txtP11Name.Name = "txtP11Name";
      this.txtP11Name.TextChanged += new System.EventHandler(this.txtP11Name_TextChanged);
      // 
      // epErrorProvider
      // 
      this.epErrorProvider.ContainerControl = this;
      // 
      // CWizardPage15
      // 
      this.Controls.Add(this.lblP11Name);
      this.Controls.Add(this.txtP11Name);
      this.Name = "CWizardPage15";
      resources.ApplyResources(this, "$this");
      ((System.ComponentModel.ISupportInitialize)(this.epErrorProvider)).EndInit();
      this.ResumeLayout(false);
      this.PerformLayout();

    }
    #endregion
    #endregion
  }
}
