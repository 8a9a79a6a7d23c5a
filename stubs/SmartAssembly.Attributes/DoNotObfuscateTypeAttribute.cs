// Stand-in for the obfuscator's marker attribute (SmartAssembly.Attributes). It only marks a
// type; nothing is obfuscated here.
using System;

namespace SmartAssembly.Attributes
{
    /// <summary>Marks a type whose name must be kept.</summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Interface | AttributeTargets.Enum | AttributeTargets.Delegate)]
    public sealed class DoNotObfuscateTypeAttribute : Attribute
    {
    }
}
