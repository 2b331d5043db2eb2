using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[assembly: Guid("a7a84f28-c192-44ad-b678-3b325c5c5c4e")]

// General Information about an assembly is controlled through the following 
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.
[assembly: AssemblyTitle("SignPDF")]
[assembly: AssemblyDescription("Command-line utility to sign a PDF file using a remote PDF signing service (SmartSign)")]
[assembly: AssemblyCompany("weldaVo")]
[assembly: AssemblyProduct("SignPDF")]
[assembly: AssemblyCopyright("Copyright © weldaVo 2024")]
[assembly: AssemblyTrademark("")]

[assembly: ComVisible(false)]
[assembly: CLSCompliant(true)]
[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]
