// Stand-in for the desktop GIS host SDK's in-process hosting: Resolver.Install lets a program that is
// not the host find the host's assemblies; Environment.AssemblyInitialize starts the host in this
// process (its project, map, layer and queued-task libraries) and AssemblyCleanup ends it. Plain: it
// loads no add-in and shows no window.
using System;
using System.IO;
using System.Reflection;

namespace ArcGIS.Core.Hosting
{
    public static class Resolver
    {
        private static string _folder;

        /// <summary>Resolves the host's assemblies from the named product's folder: the stand-in's product lies beside this assembly.</summary>
        public static void Install(string product)
        {
            if (_folder != null) return;
            _folder = Path.GetDirectoryName(typeof(Resolver).Assembly.Location);
            AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
            {
                var file = Path.Combine(_folder, new AssemblyName(e.Name).Name + ".dll");
                return File.Exists(file) ? Assembly.LoadFrom(file) : null;
            };
        }
    }

    public static class Environment
    {
        private static readonly string[] HostAssemblies = { "ArcGIS.Core", "ArcGIS.Desktop.Framework", "ArcGIS.Desktop.Mapping" };

        /// <summary>Starts the host in this process: its libraries are loaded (through the resolver once it is installed).</summary>
        public static void AssemblyInitialize()
        {
            foreach (var name in HostAssemblies) Assembly.Load(name);
        }

        /// <summary>Ends the host session. The stand-in's host holds nothing to release.</summary>
        public static void AssemblyCleanup() { }
    }
}
