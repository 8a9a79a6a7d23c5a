/*
 * An assembly-level attribute that records a file version string and may be applied at most once
 * per assembly.
 */
namespace System.Reflection
{
    using System;

    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple=false)]
    public class AssemblyFileVersionAttribute : Attribute
    {
        public AssemblyFileVersionAttribute(string version)
        {
            this.Version = version;
        }

        public string Version { get; private set; }
    }
}
