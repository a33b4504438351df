/*
 * Shows an About dialog whose caption, support phone, web and mail links come from COEMLocalizer,
 * with an icon file from the startup folder and the product version. The system information button
 * starts an executable whose path is read from HKLM. The link labels hand the URL or a mailto
 * address to the shell. OpenWebLink relies on GetDefaultBrowserString, which reads the HTTP open
 * command from the registry, and on SplitCommandLine, which splits that command into the
 * executable and its arguments. Handled failures are wrapped in an ApplicationException with a
 * localized message and passed to ExceptionProcessor.Process.
 */
namespace SimpleCoverSheet.Forms
{
  using System;
  using System.ComponentModel;
  using System.Diagnostics;
  using System.IO;
  using System.Collections;
  using System.Drawing;
  using System.Windows.Forms;
  using Microsoft.Win32;

  using SimpleCoverSheet.Localization;
  using SimpleCoverSheet.Utils;

  using SimpleCoverSheetShared;

  /// <summary>
  /// Summary description for frmAbout.
  /// </summary>
  [ToolboxItem(false)]
  public class frmAbout : Form
  {
    #region Constants
    private const string REG_KEY_SYSINFO_LOC = @"SOFTWARE\Microsoft\Shared Tools Location";
    private const string REG_VAL_SYSINFOLOC = @"MSINFO";
    /// <summary>
    /// Key under HKEY_LOCAL_MACHINE, plus the value name within it, whose string is the full path
    /// of the system information executable that StartSysInfo runs.
    /// </summary>
    private const string REG_KEY_SYSINFO = @"SOFTWARE\Microsoft\Shared Tools\MSINFO";
    private const string REG_VAL_SYSINFO = @"PATH";
    /// <summary>
    /// Key under HKEY_CLASSES_ROOT that holds the command line used to open HTTP links; the empty
    /// value name selects the key's default value.
    /// </summary>
    private const string REG_KEY_DEFAULT_BROWSER_LOC = @"HTTP\shell\open\command";
    private const string REG_VAL_DEFAULT_BROWSER = @"";
    #endregion
    #region Fields
    private System.ComponentModel.IContainer components = null;
    private System.Windows.Forms.Button btnOK;
    private System.Windows.Forms.Label lblBevel;
    private System.Windows.Forms.Label lblSupportContacts;
    private System.Windows.Forms.Label lblWebSite;
    private System.Windows.Forms.LinkLabel lllSupportWebSite;
    private System.Windows.Forms.Label lblEMail;
    private System.Windows.Forms.LinkLabel lllSupportEMail;
    private System.Windows.Forms.Label lblPhone;
    private System.Windows.Forms.Label lblSupportPhoneNumber;
    private System.Windows.Forms.PictureBox picApplicationIcon;
    private System.Windows.Forms.Label lblApplication;
    private System.Windows.Forms.Label lblVersion;
    private System.Windows.Forms.Button btnSysInfo;
    #endregion
    public frmAbout()
    {
      //
      // Required for Windows Form Designer support
      //
      this.InitializeComponent();
      // Swaps the literal product name in the designer-set caption for the branded caption, so the
      // resource text can keep the literal.
      this.Text = this.Text.Replace(@"SimpleCoverSheet", COEMLocalizer.ApplicationCaption);
      this.lblApplication.Text = COEMLocalizer.ApplicationCaption;
      this.lblSupportPhoneNumber.Text = COEMLocalizer.PhoneSupport;
      // Links are cleared before the text changes; one link is then added over the full text
      // length with the text as its LinkData, so the whole label is clickable. A 12-character
      // address gives one link from 0 to 12.
      this.lllSupportWebSite.Links.Clear();
      this.lllSupportWebSite.Text = COEMLocalizer.SupportURL;
      this.lllSupportWebSite.Links.Add(0, this.lllSupportWebSite.Text.Length, this.lllSupportWebSite.Text);
      this.lllSupportEMail.Links.Clear();
      this.lllSupportEMail.Text = COEMLocalizer.MailSupport;
      this.lllSupportEMail.Links.Add(0, this.lllSupportEMail.Text.Length, this.lllSupportEMail.Text);
      // StretchImage together with the 32x32 client size scales whichever icon file is loaded to
      // that size.
      this.picApplicationIcon.SizeMode=PictureBoxSizeMode.StretchImage;
      Bitmap bmp= null;
      // logocs.ico wins over Logo.ico; if neither exists, the picture keeps the image set in
      // InitializeComponent.
      if (System.IO.File.Exists(Application.StartupPath + @"\logocs.ico"))
      {
        bmp = new Bitmap(Application.StartupPath + @"\logocs.ico");
        this.picApplicationIcon.ClientSize=new Size(32,32);
        this.picApplicationIcon.Image = bmp;
        this.Icon = new Icon(Application.StartupPath + @"\logocs.ico");
      }
      else if(System.IO.File.Exists(Application.StartupPath + @"\Logo.ico"))
      {
        bmp = new Bitmap(Application.StartupPath + @"\Logo.ico");
        this.picApplicationIcon.ClientSize=new Size(32,32);
        this.picApplicationIcon.Image = bmp;
        this.Icon = new Icon(Application.StartupPath + @"\Logo.ico");
      }
      // Application.ProductVersion is read from the entry assembly's attributes.
      this.lblVersion.Text = Application.ProductVersion;
    }
    #region Form Event Listeners
    /// <summary>
    /// This method is called when the sysinfo button is clicked.
    /// </summary>
    /// <param name="sender">Event sender.</param>
    /// <param name="e">Event arguments.</param>
    private void btnSysInfo_Click(object sender, System.EventArgs e)
    {
      this.StartSysInfo();
    }
    #endregion
    #region StartHelp Support
    /// <summary>
    /// Starts the system information utility whose location is read from the registry.
    /// </summary>
    private void StartSysInfo ()
    {
      try
      {
        // Get sysinfo location from Registry
        string SysInfoPath = null;
        // OpenSubKey returns null when the key is missing, and only that case shows the "could not
        // locate" message.
        RegistryKey rk = Registry.LocalMachine.OpenSubKey (REG_KEY_SYSINFO);
        if(rk != null)
        {
          // Convert.ToString turns a missing value (null) into an empty string, so a missing PATH
          // value falls through both checks and nothing is shown.
          SysInfoPath = Convert.ToString (rk.GetValue (REG_VAL_SYSINFO));	
          if (SysInfoPath != String.Empty)
          {
            if (System.IO.File.Exists(SysInfoPath))
            {
              ProcessStartInfo startInfo = new ProcessStartInfo();
              startInfo.FileName = SysInfoPath;
              // With shell execution the path is launched the way the Windows shell would open it.
              startInfo.UseShellExecute = true;
              Process.Start(startInfo);// Start sysoinfo viewer
            }
            else
            {
              MessageBox.Show(Localizer.FormAbout_SysInfoFileUnavailable,
                              COEMLocalizer.ApplicationCaption,
                              MessageBoxButtons.OK,
                              MessageBoxIcon.Error);
            }
          }
        }
        else
        {
          MessageBox.Show(Localizer.FormAbout_CouldNotLocateSysInfoUtility,
                          COEMLocalizer.ApplicationCaption,
                          MessageBoxButtons.OK,
                          MessageBoxIcon.Error);
        }
      }
      catch(Exception ex)
      {
        // Registry and process-start exceptions are wrapped with a localized message before being
        // reported.
        ExceptionProcessor.Process(new ApplicationException(Localizer.FormAbout_SysInfoUnavailableThisTime, ex));
      }
    }

    #endregion
    private void lllSupportWebSite_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
    {
      // Make sure that sender is really LinkLabel.
      LinkLabel ll = sender as LinkLabel;
      if (ll != null)
      {
        try
        {
          // The label text is the URL itself, so the shell opens it with whatever handler is
          // registered for it.
          Process.Start(ll.Text);
        }
        catch (Exception ex)
        {
          ExceptionProcessor.Process(new ApplicationException(Localizer.CouldNotStartYourDefaultWebbrowser, ex));
        }
      }
    }

    /// <summary>
    /// This methods opens the web reference site in the default 
    /// browser if it's possible.
    /// </summary>
    /// <param name="sLink">
    /// Link to open.
    /// </param>
    private void OpenWebLink(string sLink)
    {
      // Should form the link and open it
      // Get the name of the browser
      try
      {
        // An empty link throws here; the exception is caught below and reported like any other
        // launch failure.
        if(string.IsNullOrEmpty(sLink))
        {
          throw new ArgumentNullException(Localizer.FormAbout_CouldNotOpenBrowserEmptyWebLink);
        }
        // GetDefaultBrowserString throws when the registry key or its value is missing, and those
        // exceptions also land in the catch below.
        string[] sBrowser = this.GetDefaultBrowserString();
        if ((null == sBrowser) || (0 == sBrowser.Length))
        {
          return;
        }
        System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo();
        // The first token is taken as the executable; blanking it before the Join leaves only its
        // arguments, and Trim removes the space it leaves at the front. For tokens {b.exe, -new}
        // and link abc, Arguments becomes -new "abc".
        psi.FileName = sBrowser[0];
        sBrowser[0] = string.Empty;
        if(System.IO.File.Exists(psi.FileName))
        {
          // Double quotes inside the link become %22, so the link stays a single quoted argument.
          psi.Arguments = String.Join(@" ", sBrowser).Trim() + @" """ + sLink.Replace(@"""", @"%22") + @"""";
          psi.UseShellExecute = true;
          Process browserProcess = new Process();
          browserProcess.StartInfo = psi;
          browserProcess.Start();
        }
        else
        {
          MessageBox.Show(Localizer.CouldNotStartYourDefaultWebbrowser,
                          COEMLocalizer.ApplicationCaption,
                          MessageBoxButtons.OK,
                          MessageBoxIcon.Error);
        }
      }
      catch (Exception ex)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.CouldNotStartYourDefaultWebbrowser,ex));
      }
    }
    /// <summary>
    /// Retrieves default string for opening a web browser link. Includes the name of default name as the very first tring in the returned array.
    /// </summary>
    /// <returns>String array: First string is the default browser name, the rest ot the strings are parameter to the default browser.</returns>
    private string[] GetDefaultBrowserString()
    {
      // Get the name of the browser
      string sBrowser = null;
      RegistryKey rkBrowser = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(REG_KEY_DEFAULT_BROWSER_LOC);
      if (null == rkBrowser)
      {
        throw new Exception(Localizer.FormAbout_CouldNotFindDefaultBrowserSettings);
      }
      // The empty value name reads the key's default value, which holds the full command line.
      sBrowser = Convert.ToString(rkBrowser.GetValue(REG_VAL_DEFAULT_BROWSER));
      if (string.IsNullOrEmpty(sBrowser))
      {
        throw new Exception(Localizer.FormAbout_CouldNotRetrieveDefaultBrowserSettings);
      }

      // Remove quotes and divide the string by them
      return this.SplitCommandLine(sBrowser, true);
    }
    /// <summary>
    /// Splits the command line into array of strings. Assumes that all parameters with spaces are enqueued in quotes.
    /// </summary>
    /// <param name="args">The args string to split.</param>
    /// <param name="bRemoveQuotes">Remove quotes or not.</param>
    /// <returns>String array with found parts.</returns>
    /// <remarks>This method is very primitive one - it makes no checks of the input string.</remarks>
    private string[] SplitCommandLine(string args, bool bRemoveQuotes)
    {
      // Remove quotes and divide the string by them
      int iQuoteEnd = -1;
      // With quote removal the substring starts one character later and is two characters shorter,
      // which drops both quote characters; without it the quotes are kept.
      int iAdjustment = 0;
      if (bRemoveQuotes) iAdjustment = 1;
      // For args "C:\b.exe" -a "x y" the result is {C:\b.exe, -a, x y}: the quoted parts are taken
      // whole, and the text between and after them is split on spaces.
      ArrayList list = new ArrayList();
      // Get beginning and end of the quote.
      int iQuoteBegin = args.IndexOf('"');
      // Run over all quotes
      while (iQuoteBegin >= 0)
      {
        // Looks for the matching closing quote; if there is none, the loop stops and the rest is
        // handled after it.
        iQuoteEnd = args.IndexOf('"', iQuoteBegin + 1);
        if (iQuoteEnd <= 0) break;
        // Remove quotes and add them to the list
        list.Add(args.Substring(iQuoteBegin + iAdjustment, iQuoteEnd - iQuoteBegin + 1 - (iAdjustment * 2)));
        // get next quote.
        iQuoteBegin = args.IndexOf('"', iQuoteEnd + 1);
        // Unquoted text is added only when something lies between the closing quote and the next
        // opening quote; empty entries from repeated spaces are dropped.
        if (iQuoteBegin > iQuoteEnd + 1)
        {
          list.AddRange(args.Substring(iQuoteEnd + 1, iQuoteBegin - iQuoteEnd - 1).Split(new char[] { ' ' },StringSplitOptions.RemoveEmptyEntries));
        }
      }
      // Process remaning 
      if (iQuoteEnd + 1 < args.Length)
      {
        // The text after the last closing quote is split on spaces; if the string has no quotes,
        // iQuoteEnd stays -1 and the whole string is split.
        list.AddRange(args.Substring(iQuoteEnd + 1, args.Length - iQuoteEnd - 1).Split(new char[] { ' ' },StringSplitOptions.RemoveEmptyEntries));
      }
      // Make it string array now
      string[] sa = (string[])list.ToArray(typeof(string));
      return sa;
    }
    private void lllSupportEMail_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
    {
      try
      {
        // The mailto: prefix makes the shell open the default mail program addressed to the label
        // text.
        Process.Start("mailto:" + this.lllSupportEMail.Text);
      }
      catch(Exception ex)
      {
        ExceptionProcessor.Process(new ApplicationException(Localizer.FormAbout_UnableStartMailProgram, ex));
      }
    }
    #region Dispose
    /// <summary>
    /// Disposes the designer container on explicit disposal, then lets Form release the controls
    /// and window.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (components != null)
        {
          components.Dispose();
        }
      }
      base.Dispose(disposing);
    }
    #endregion
    #region Windows Form Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmAbout));
      this.btnOK = new System.Windows.Forms.Button();
      this.lblBevel = new System.Windows.Forms.Label();
      this.lblSupportContacts = new System.Windows.Forms.Label();
      this.lblWebSite = new System.Windows.Forms.Label();
      this.lllSupportWebSite = new System.Windows.Forms.LinkLabel();
      this.lblEMail = new System.Windows.Forms.Label();
      this.lllSupportEMail = new System.Windows.Forms.LinkLabel();
      this.lblPhone = new System.Windows.Forms.Label();
      this.lblSupportPhoneNumber = new System.Windows.Forms.Label();
      this.picApplicationIcon = new System.Windows.Forms.PictureBox();
      this.lblApplication = new System.Windows.Forms.Label();
      this.lblVersion = new System.Windows.Forms.Label();
      this.btnSysInfo = new System.Windows.Forms.Button();
      ((System.ComponentModel.ISupportInitialize)(this.picApplicationIcon)).BeginInit();
      this.SuspendLayout();
      resources.ApplyResources(this.btnOK, "btnOK");
      this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.btnOK.Name = "btnOK";
      this.btnOK.UseVisualStyleBackColor = true;
      resources.ApplyResources(this.lblBevel, "lblBevel");
      this.lblBevel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.lblBevel.Name = "lblBevel";
      resources.ApplyResources(this.lblSupportContacts, "lblSupportContacts");
      this.lblSupportContacts.Name = "lblSupportContacts";
      resources.ApplyResources(this.lblWebSite, "lblWebSite");
      this.lblWebSite.Name = "lblWebSite";
      resources.ApplyResources(this.lllSupportWebSite, "lllSupportWebSite");
      this.lllSupportWebSite.Name = "lllSupportWebSite";
      this.lllSupportWebSite.TabStop = true;
      this.lllSupportWebSite.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lllSupportWebSite_LinkClicked);
      resources.ApplyResources(this.lblEMail, "lblEMail");
      this.lblEMail.Name = "lblEMail";
      resources.ApplyResources(this.lllSupportEMail, "lllSupportEMail");
      this.lllSupportEMail.Name = "lllSupportEMail";
      this.lllSupportEMail.TabStop = true;
      this.lllSupportEMail.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lllSupportEMail_LinkClicked);
      resources.ApplyResources(this.lblPhone, "lblPhone");
      this.lblPhone.Name = "lblPhone";
      resources.ApplyResources(this.lblSupportPhoneNumber, "lblSupportPhoneNumber");
      this.lblSupportPhoneNumber.ForeColor = System.Drawing.Color.SaddleBrown;
      this.lblSupportPhoneNumber.Name = "lblSupportPhoneNumber";
      this.picApplicationIcon.Image = global::SimpleCoverSheet.Properties.Resources.scs;
      resources.ApplyResources(this.picApplicationIcon, "picApplicationIcon");
      this.picApplicationIcon.Name = "picApplicationIcon";
      this.picApplicationIcon.TabStop = false;
      resources.ApplyResources(this.lblApplication, "lblApplication");
      this.lblApplication.Name = "lblApplication";
      resources.ApplyResources(this.lblVersion, "lblVersion");
      this.lblVersion.Name = "lblVersion";
      resources.ApplyResources(this.btnSysInfo, "btnSysInfo");
      this.btnSysInfo.Name = "btnSysInfo";
      this.btnSysInfo.UseVisualStyleBackColor = true;
      this.btnSysInfo.Click += new System.EventHandler(this.btnSysInfo_Click);
      // 
      // frmAbout
      // 
      this.AcceptButton = this.btnOK;
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.btnSysInfo);
      this.Controls.Add(this.lblVersion);
      this.Controls.Add(this.lblApplication);
      this.Controls.Add(this.picApplicationIcon);
      this.Controls.Add(this.lblSupportPhoneNumber);
      this.Controls.Add(this.lblPhone);
      this.Controls.Add(this.lllSupportEMail);
      this.Controls.Add(this.lblEMail);
      this.Controls.Add(this.lllSupportWebSite);
      this.Controls.Add(this.lblWebSite);
      this.Controls.Add(this.lblSupportContacts);
      this.Controls.Add(this.lblBevel);
      this.Controls.Add(this.btnOK);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "frmAbout";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      ((System.ComponentModel.ISupportInitialize)(this.picApplicationIcon)).EndInit();
      this.ResumeLayout(false);
      this.PerformLayout();

    }
    #endregion
  }
}
