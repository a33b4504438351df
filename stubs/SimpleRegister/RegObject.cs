// Stand-in for the SimpleRegister.Net licence library (the registration dialog and licence file
// check of the product). It recognises no licence: CheckRegistration always leaves a state below
// None, so the program stays in freeware mode. Show(false) shows nothing, so an unattended start
// never blocks; Show(true) tells the user that no licence is registered.
using System;
using System.Windows.Forms;

namespace SimpleRegister
{
    public enum CurrentRegisterState
    {
        NotRegistered = -1,
        None = 0,
        Trial = 1,
        Registered = 2
    }

    public enum SimpleProgram
    {
        SimpleIndex = 0,
        SimpleCoverSheet = 1
    }

    public interface IRegObject : ISimpleRegister.IRegisterStatus
    {
        int FingerPrintOptionsCode { get; set; }
        string MainLicenseFileName { get; set; }
        string MainLicenseFilePassword { get; set; }
        string GlobalAuthorizationCodePassword { get; set; }
        SimpleProgram ActiveProgram { get; set; }
        string ProgramVersion { get; set; }
        bool ExitAfterRegister { get; }
        void CheckRegistration();
        void Show(bool Force);
    }

    public class RegObject : IRegObject
    {
        public int FingerPrintOptionsCode { get; set; }
        public string MainLicenseFileName { get; set; }
        public string MainLicenseFilePassword { get; set; }
        public string GlobalAuthorizationCodePassword { get; set; }
        public SimpleProgram ActiveProgram { get; set; }
        public string ProgramVersion { get; set; }
        public bool ExitAfterRegister { get { return false; } }
        public CurrentRegisterState CurrentLicense { get; private set; } = CurrentRegisterState.None;

        /// <summary>No licence file or key is ever accepted.</summary>
        public void CheckRegistration()
        {
            CurrentLicense = CurrentRegisterState.NotRegistered;
        }

        public void Show(bool Force)
        {
            if (Force)
                MessageBox.Show("This copy is not registered. Registration is not available in this build.",
                    "Registration", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}

namespace ISimpleRegister
{
    /// <summary>The licence state as the library reports it.</summary>
    public interface IRegisterStatus
    {
        SimpleRegister.CurrentRegisterState CurrentLicense { get; }
    }
}
