using System;
using System.Reflection;
using System.Runtime.InteropServices;

// Version information for an assembly consists of the following four values:
//
// Major Version
// Minor Version 
// Build Number
// Revision
//
[assembly: AssemblyVersion("5.6.1")]
[assembly: AssemblyFileVersion("5.6.1")]
[assembly: AssemblyConfiguration("Release")]
[assembly: AssemblyCompany("FenlaRio Cyber Security Solutions")]
[assembly: AssemblyProduct("pivCLASS Application Framework")]
[assembly: AssemblyCopyright("Copyright © 2015")]
[assembly: AssemblyTrademark("")]
[assembly: AssemblyDescription("pivCLASS Application Framework")]

[assembly: ComVisible(false)]
[assembly: CLSCompliant(true)]
