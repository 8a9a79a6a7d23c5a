// Stand-in of WPF (PresentationCore, namespace System.Windows.Resources) for test runs under Mono:
// the attribute a WPF build puts on an assembly for each loose content file it ships, so that
// reading such an assembly's attributes (as a ResourceManager does) finds its type.
namespace System.Windows.Resources
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class AssemblyAssociatedContentFileAttribute : Attribute
    {
        public AssemblyAssociatedContentFileAttribute(string relativeContentFilePath)
        {
            RelativeContentFilePath = relativeContentFilePath;
        }

        public string RelativeContentFilePath { get; private set; }
    }
}
