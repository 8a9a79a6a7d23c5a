// Stand-in for the Compact Framework device designer's attribute (Visual Studio smart-device SDK,
// not to be had here). It only marks a component; nothing reads it at run time.
using System;

namespace Microsoft.CompactFramework.Design
{
    [AttributeUsage(AttributeTargets.Class, Inherited = true)]
    public sealed class DesktopCompatibleAttribute : Attribute
    {
        public DesktopCompatibleAttribute(bool desktopCompatible)
        {
            DesktopCompatible = desktopCompatible;
        }

        public bool DesktopCompatible { get; private set; }
    }
}
