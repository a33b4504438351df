using System.Reflection;

// Information about this assembly is defined by the following attributes. 
// Change them to the values specific to your project.

[assembly: AssemblyTitle("CalnoNor")]
[assembly: AssemblyDescription("Control used to replace saving an input PDF / image from a scanned document with data from a scanned barcode.")]
[assembly: AssemblyConfiguration("")]
[assembly: AssemblyCompany("CalnoNor")]
[assembly: AssemblyProduct("CalnoNor.NET")]
[assembly: AssemblyCopyright("Copyright © 2015 CalnoNor")]
[assembly: AssemblyTrademark("")]
[assembly: AssemblyCulture("")]		

// The assembly version has the format "{Major}.{Minor}.{Build}.{Revision}".
// The form "{Major}.{Minor}.*" will automatically update the build and revision,
// and "{Major}.{Minor}.{Build}.*" will update just the revision.

[assembly: AssemblyVersion("12.0.202.0")]
[assembly: AssemblyFileVersion("12.0.202.0")]
