using System;
using System.Reflection;
using System.Resources;
using System.Runtime.InteropServices;

// General Information about an assembly is controlled through the following 
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.

// Review the values of the assembly attributes

[assembly: AssemblyTitle("Aspect Type Defintion---Pocket PC")]
[assembly: AssemblyCompany("Sample Vendor Inc.")]
[assembly: AssemblyProduct("Aspect")]
[assembly: AssemblyCopyright("Copyright ? 2005-2012 Sample Vendor")]
[assembly: AssemblyTrademark("")]
[assembly: AssemblyDescription("Project, Tag and attribute entities and their relationships")]

[assembly: NeutralResourcesLanguage("en-US")]

[assembly: System.CLSCompliant(false)]

[assembly: ComVisible(false)]
