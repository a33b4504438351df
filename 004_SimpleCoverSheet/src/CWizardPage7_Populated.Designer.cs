using SimpleCoverSheet.Localization;
using SimpleCoverSheetShared;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace SimpleCoverSheet
{
  /// <summary>
  /// CWizardPage7_Populated contains fields for a populated type of barcode.
  /// </summary>
  public partial class CWizardPage7_Populated : CWizardPage7Base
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
    /// Initializes a new instance of the <see cref="CWizardPage7_Populated"/> class.
    /// </summary>
    /// <param name="parentForm">The parent form.</param>
    /// <param name="isLastPage">if set to <see langword="true"/> [is last page].</param>
    public CWizardPage7_Populated( frmAddItemWizard parentForm, bool isLastPage ) : base( parentForm, isLastPage )
    {
      InitializeComponent();

      this.lblP7Description.Text = String.Format( Localizer.CWizardPage4_DescriptionDefault, COEMLocalizer.ApplicationCaption );

      frmWizardBase f = this.ParentForm as frmWizardBase;
      if ( f != null && f.WizardMode == ESCSWizardMode.wmEditActionMode )
      {
        this.chkCycle.Enabled = false;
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

      if ( !m_htFieldInfo.ContainsKey( "IsCycled" ) )
      {
        throw new InvalidOperationException( "Invalid 'fieldInfo'." );
      }

      this.chkCycle.Checked = ( bool ) m_htFieldInfo[ "IsCycled" ];
      base.SetPageValues( m_htFieldInfo );
    }

    /// <summary>
    /// Gets the page values.
    /// </summary>
    /// <returns>Page values with stored into the context.</returns>
    public override object GetPageValues()
    {
      m_htFieldInfo[ "IsCycled" ] = this.chkCycle.Checked;
      return base.GetPageValues();
    }

    /// <summary>
    /// Determines whether page contains valid data.
    /// </summary>
    /// <returns>IsPageValid <see langword="true"/> if page is valid; otherwise, <see langword="false"/>.</returns>
    public override bool IsPageValid()
    {
      return base.IsPageValid();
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CWizardPage7_Populated));
            this.chkCycle = new System.Windows.Forms.CheckBox();
            this.lblP7Description = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // chkCycle
            // 
            resources.ApplyResources(this.chkCycle, "chkCycle");
            this.chkCycle.Name = "chkCycle";
            this.chkCycle.UseVisualStyleBackColor = true;
            // 
            // lblP7Description
            // 
            resources.ApplyResources(this.lblP7Description, "lblP7Description");
            this.lblP7Description.MaximumSize = new System.Drawing.Size(416, 80);
            this.lblP7Description.Name = "lblP7Description";
            // 
            // CWizardPage7_Populated
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.chkCycle);
            this.Controls.Add(this.lblP7Description);
            this.Name = "CWizardPage7_Populated";
            this.Controls.SetChildIndex(this.lblP7Description, 0);
            this.Controls.SetChildIndex(this.chkCycle, 0);
            this.Controls.SetChildIndex(this.lblP7TextFileName, 0);
            this.Controls.SetChildIndex(this.txtP7TextFileName, 0);
            this.Controls.SetChildIndex(this.btnP7Browse, 0);
            this.Controls.SetChildIndex(this.txtP6Name, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
    }

    #endregion

    private System.Windows.Forms.CheckBox chkCycle;
    private System.Windows.Forms.Label lblP7Description;
  }
}
