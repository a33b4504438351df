using System;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
  /// <summary>
  /// CWizardPage7_Selected contains fields for a selected type of barcode.
  /// </summary>
  public partial class CWizardPage7_Selected : CWizardPage7Base
  {
    #region Variables

    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Stores the restored field's info from page context, while normal page s showed.
    /// </summary>
    private System.Collections.Hashtable m_htFieldInfo;

    #endregion

    /// <summary>
    /// Initializes a new instance of the <see cref="CWizardPage7_Selected"/> class.
    /// </summary>
    /// <param name="parentForm">The parent form.</param>
    /// <param name="isLastPage">if set to <see langword="true"/> [is last page].</param>
    public CWizardPage7_Selected( frmAddItemWizard parentForm, bool isLastPage ) : base( parentForm, isLastPage )
    {
      this.MainCaption = Localizer.CompleteInsertion;
      this.DescriptionCaption = String.Empty;
      InitializeComponent();

      frmWizardBase f = this.ParentForm as frmWizardBase;
      if ( f != null && f.WizardMode == ESCSWizardMode.wmEditActionMode )
      {
        this.chkLimitToList.Enabled = false;
      }
    }

    /// <summary>
    /// Sets the page values.
    /// </summary>
    /// <param name="fieldInfo">The field info.</param>
    /// <exception cref="System.ArgumentNullException"></exception>
    /// <exception cref="System.ArgumentException"></exception>
    /// <exception cref="System.InvalidOperationException"></exception>
    public override void SetPageValues( object fieldInfo )
    {
      if ( fieldInfo == null )
      {
        throw new ArgumentNullException( String.Format( Localizer.Error_InputParameterCouldNotBeNull, "fieldInfo" ) );
      }

      m_htFieldInfo = fieldInfo as System.Collections.Hashtable;
      if ( m_htFieldInfo == null )
      {
        throw new ArgumentException( String.Format( Localizer.Error_ExpectedObjectOfType, "Hashtable" ) );
      }

      if ( !m_htFieldInfo.ContainsKey( "FillType" ) )
      {
        throw new InvalidOperationException( "Invalid 'fieldInfo'." );
      }

      this.chkLimitToList.Checked = ( ESCSFillType ) m_htFieldInfo[ "FillType" ] == ESCSFillType.scsDropDownList;

      base.SetPageValues( m_htFieldInfo );
      FitControlSize();
    }

    /// <summary>
    /// Gets the page values.
    /// </summary>
    /// <returns>Page values with stored into the context.</returns>
    public override object GetPageValues()
    {
      m_htFieldInfo = ( System.Collections.Hashtable ) base.GetPageValues();

      if ( this.chkLimitToList.Checked )
      {
        m_htFieldInfo[ "FillType" ] = ESCSFillType.scsDropDownList;
      }
      else
      {
        m_htFieldInfo[ "FillType" ] = ESCSFillType.scsComboBox;
      }
      return ( object ) m_htFieldInfo;
    }

    /// <summary>
    /// Determines whether page contains valid data.
    /// </summary>
    /// <returns>IsPageValid <see langword="true"/> if page is valid; otherwise, <see langword="false"/>.</returns>
    public override bool IsPageValid()
    {
      return base.IsPageValid();
    }

    private void btnP7Browse_Click( object sender, EventArgs e )
    {
      string strFileName = base.GetFileName( ESCSFileTypes.scsTextFile, this.txtP7TextFileName.Text );
      if ( !String.IsNullOrEmpty( strFileName ) )
      {
        this.txtP7TextFileName.Text = strFileName;
      }
    }

    #region Component Designer generated code

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose( bool disposing )
    {
      if ( disposing && ( components != null ) )
      {
        components.Dispose();
      }
      base.Dispose( disposing );
    }

    /// <summary>
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage7_Selected));
            this.chkLimitToList = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // btnP7Browse
            // 
            this.btnP7Browse.AccessibleDescription = null;
            this.btnP7Browse.AccessibleName = null;
            resources.ApplyResources(this.btnP7Browse, "btnP7Browse");
            this.btnP7Browse.BackgroundImage = null;
            this.btnP7Browse.Font = null;
            // 
            // lblP7TextFileName
            // 
            this.lblP7TextFileName.AccessibleDescription = null;
            this.lblP7TextFileName.AccessibleName = null;
            resources.ApplyResources(this.lblP7TextFileName, "lblP7TextFileName");
            this.lblP7TextFileName.Font = null;
            // 
            // txtP7TextFileName
            // 
            this.txtP7TextFileName.AccessibleDescription = null;
            this.txtP7TextFileName.AccessibleName = null;
            resources.ApplyResources(this.txtP7TextFileName, "txtP7TextFileName");
            this.txtP7TextFileName.BackgroundImage = null;
            this.txtP7TextFileName.Font = null;
            // 
            // txtP6Name
            // 
            this.txtP6Name.AccessibleDescription = null;
            this.txtP6Name.AccessibleName = null;
            resources.ApplyResources(this.txtP6Name, "txtP6Name");
            this.txtP6Name.BackgroundImage = null;
            this.txtP6Name.Font = null;
            // 
            // chkLimitToList
            // 
            this.chkLimitToList.AccessibleDescription = null;
            this.chkLimitToList.AccessibleName = null;
            resources.ApplyResources(this.chkLimitToList, "chkLimitToList");
            this.chkLimitToList.BackgroundImage = null;
            this.chkLimitToList.Font = null;
            this.chkLimitToList.Name = "chkLimitToList";
            this.chkLimitToList.UseVisualStyleBackColor = true;
            // 
            // CWizardPage7_Selected
            // 
            this.AccessibleDescription = null;
            this.AccessibleName = null;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = null;
            this.Controls.Add(this.chkLimitToList);
            this.Font = null;
            this.Name = "CWizardPage7_Selected";
            this.Controls.SetChildIndex(this.chkLimitToList, 0);
            this.Controls.SetChildIndex(this.txtP6Name, 0);
            this.Controls.SetChildIndex(this.lblP7TextFileName, 0);
            this.Controls.SetChildIndex(this.txtP7TextFileName, 0);
            this.Controls.SetChildIndex(this.btnP7Browse, 0);
            this.ResumeLayout(false);
            this.PerformLayout();   
    }

    #endregion

    private System.Windows.Forms.CheckBox chkLimitToList;
  }
}
