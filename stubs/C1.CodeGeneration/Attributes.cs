// Stand-in for the control vendor's code-generation attributes (C1.CodeGeneration). They only
// mark classes and fields; the dependency properties they describe are written out by hand in
// the controls, so no generator reads them here.
using System;

namespace C1.CodeGeneration
{
    /// <summary>Marks a control class.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class C1ControlAttribute : Attribute
    {
        public bool SetDefaultStyleKey { get; set; } = true;
        public bool CheckLicense { get; set; } = true;
        public bool GenerateCommonApi { get; set; }
        public bool NeedsInitializeStatic { get; set; }
    }

    /// <summary>Marks the backing field of a dependency property.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public sealed class C1DependencyPropertyAttribute : Attribute
    {
        public bool OnChangedNeedsValues { get; set; }
        public bool OnChangedEvent { get; set; }
        public string ValidationCallback { get; set; }
    }

    /// <summary>Names a template part of a control.</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public sealed class C1TemplatePartAttribute : Attribute
    {
        public string Name { get; set; }
        public Type Type { get; set; }
    }

    /// <summary>Names a visual state of a control and the condition that selects it.</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public sealed class C1VisualStateAttribute : Attribute
    {
        public string Name { get; set; }
        public string GroupName { get; set; }
        public string Condition { get; set; }
    }
}
