/*
 * Checks the license through a registration library loaded at run time and records in IsFreeware
 * whether the program runs as freeware, which FreewareWarning then uses to gate features.
 * ShowRegister must run first to update that flag.
 */
using SimpleRegister;
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Simple.FileFunctions;
using SimpleCoverSheetShared;

namespace SimpleCoverSheet
{
  public static class License
  {
    /// <summary>
    /// Starts true, so any feature check made before ShowRegister treats the program as freeware.
    /// </summary>
    public static Boolean IsFreeware = true;

    public static Boolean ShowRegister( Boolean Force )
    {
      Boolean bRtn = true;

      IRegObject SRR = default( IRegObject );
      SRR = ( IRegObject ) Assembly.LoadFrom( Path.Combine( AppDomain.CurrentDomain.BaseDirectory, "SimpleRegister.Net.dll" ) ).CreateInstance( "SimpleRegister.RegObject" );
      SRR.FingerPrintOptionsCode = 0x4080;
      SRR.MainLicenseFileName = Path.Combine( Folders.GetWritableAppDataPath( "SimpleCoversheet" ), "scseng04.dll" );
      SRR.MainLicenseFilePassword = "LICENSE_FILE_PASSWORD_PLACEHOLDER";
      SRR.GlobalAuthorizationCodePassword = "AUTHORIZATION_CODE_PASSWORD_PLACEHOLDER";
      SRR.ActiveProgram = SimpleProgram.SimpleCoverSheet;
      SRR.ProgramVersion = Application.ProductVersion;
      // The dialog opens when the license state is None or lower, or whenever Force is set.
      SRR.CheckRegistration();        
      //show the register dialog
      if ( SRR.CurrentLicense <= CurrentRegisterState.None | Force )
      {
        SRR.Show( Force );
      }
      // A state below None, or a request to exit after registering, makes ShowRegister return
      // false.
      if ( SRR.CurrentLicense < CurrentRegisterState.None || SRR.ExitAfterRegister )
      {
        bRtn = false;
        IsFreeware = true;
      }
      else
      {
        IsFreeware = false;
      }

      return bRtn;
    }

    public static Boolean FreewareWarning()
    {
      if ( Convert.ToBoolean( IsFreeware ) )
      {
        if ( MessageBox.Show( "This feature is only available in the full version. Open the order page in your browser?", "Activation Required", MessageBoxButtons.YesNo ) == DialogResult.Yes )
          Process.Start( COEMLocalizer.OrderURL );
      }
      // Returns the flag whether or not the user chose to open the order page.
      return IsFreeware;
    }
  }
}
