// Stand-in for the Atalasoft imaging SDK's licence registration, written from FileClient's calls.
// No licence text is ever accepted here: there is no key, setting or bypass.
using System;

namespace Atalasoft.Licensing
{
    /// <summary>The SDK's licence exception.</summary>
    public class LicenseException : Exception
    {
        public LicenseException(string message) : base(message) { }
    }

    public static class AtalaLicense
    {
        /// <summary>Always refuses: the stand-in can check no signature, so any licence text is rejected.</summary>
        public static void SetAssemblyLicense(string license)
        {
            throw new LicenseException("The imaging SDK licence was refused: no licence can be validated by this stand-in.");
        }
    }
}
