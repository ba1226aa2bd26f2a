using System;
using System.Reflection;
using System.Runtime.InteropServices;

// General Information about an assembly is controlled through the following 
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.

[assembly: AssemblyTitle("T4TraceListener.40")]
[assembly: AssemblyDescription("Trace Listener for T4 projects")]
[assembly: AssemblyCompany("BelveVio Systems Pty Ltd")]
[assembly: AssemblyProduct("T4TraceListener.40")]
[assembly: AssemblyCopyright("Copyright ©  2013")]
[assembly: AssemblyTrademark("")]

// Version information for an assembly consists of the following four values:
//
//      Major Version
//      Minor Version 
//      Build Number
//      Revision
//

// Setting ComVisible to false makes the types in this assembly not visible 
// to COM components.  If you need to access a type in this assembly from COM, 
// set the ComVisible attribute to true on that type.

[assembly: ComVisible(false)]

// The following GUID is for the ID of the typelib if this project is exposed to COM
[assembly: Guid("4cd4d9c0-b2b1-476d-92e5-6fc129708980")]
