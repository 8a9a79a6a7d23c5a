/*
 * Opens or creates an Esri file geodatabase for the length of one callback, and can also create or
 * delete one inside a separate application domain. Apply gets a Geodatabase from
 * AccessGeodatabase, hands it to the caller's action, then closes and disposes it even if the
 * action throws. In Create mode the first access in the process creates the file and later ones
 * open it, a choice kept in a static flag shared by every instance. RunDomain and SetupDomain
 * build a second AppDomain, run RuntimeCreate or RuntimeDelete there through a proxy, and unload
 * the domain afterwards.
 */
using System;
using System.Linq;
using Esri.FileGDB;
using System.Reflection;
using System.Security.Policy;
using System.IO;
using System.Security.Permissions;

namespace SELVEREN.Aspect.GdbExporterApp.GdbStrategy
{
    internal class GeodatabaseStrategy : IFileGeodatabaseStrategy<Esri.FileGDB.Geodatabase>
    {
        private readonly string _path;
        private readonly GeodatabaseAccess _access;

        // This MUST BE STATIC to allow cross-thread free'ing and allocation to work as expected!!!
        private static bool _hasBeenCreated;
       
        /// <summary>
        /// Defaults to Create access, so the first use in the process makes the geodatabase.
        /// </summary>
        public GeodatabaseStrategy(string path)
            : this(path, GeodatabaseAccess.Create)
        {
        }

        public GeodatabaseStrategy(string path, GeodatabaseAccess access)
        {
            _path = path;
            _access = access;
        }

        public void Apply(Action<Geodatabase> strategy)
        {
            // Close runs in the finally before the using block disposes the object, so the
            // geodatabase is closed on both normal and failing paths.
            using (var geoDb = AccessGeodatabase())
            {
                try
                {              
                     strategy(geoDb);
                }
                finally
                {
                    geoDb.Close();
                }
            }
        }

        private Geodatabase AccessGeodatabase()
        {
            switch (_access)
            {
                case GeodatabaseAccess.Create:
                    // The flag is read before the try so the catch knows whether this call was
                    // opening an existing file or creating a new one.
                    bool wasCreated = _hasBeenCreated;
                    try
                    {
                        if (_hasBeenCreated)
                        {
                            return Geodatabase.Open(_path);
                        }

                        _hasBeenCreated = true;
                        return Geodatabase.Create(_path);
                    }
                    catch (FileGDBException ex)
                    {
                        // A "cannot find" message, matched in any case, after an earlier create
                        // means the file is gone; clearing the flag and recursing makes the next
                        // pass create it again. That pass starts with the flag false, so a second
                        // failure falls through to Open instead of recursing again.
                        if (wasCreated && ex.Message.ToLower().Contains("cannot find"))
                        {
                            _hasBeenCreated = false;
                            return AccessGeodatabase();
                        }

                        // Any other failure falls back to a plain open; if that also fails, its
                        // exception leaves the method.
                        return Esri.FileGDB.Geodatabase.Open(_path);
                    }

                case GeodatabaseAccess.Open:
                    return Geodatabase.Open(_path);

                default:
                    throw new InvalidOperationException("This geodatabase access mode is not supported!");
            }
        }

        public interface IRuntimeCreate
        {
            bool Run(string filepath);
        }

        /// <summary>
        /// Deriving from MarshalByRefObject makes CreateInstanceAndUnwrap return a proxy, so Run
        /// executes inside the second domain rather than the caller's.
        /// </summary>
        public class RuntimeCreate : MarshalByRefObject, IRuntimeCreate
        {
            public bool Run(string filepath)
            {
                using (var geoDb = Geodatabase.Create(filepath))
                {
                    geoDb.Close();
                }
                return true;
            }
        }

        public interface IRuntimeDelete
        {
            bool Run(string filepath);
        }

        public class RuntimeDelete : MarshalByRefObject, IRuntimeDelete
        {
            public bool Run(string filepath)
            {
                Geodatabase.Delete(filepath);
                return true;
            }
        }

        /// <summary>
        /// Only Create and Delete are accepted; the domain is unloaded in the finally even when the
        /// lookup or the call fails.
        /// </summary>
        private void RunDomain(string filepath, GeodatabaseAccess access)
        {
            AppDomain doSomethingDomain = null;
            try
            {
                doSomethingDomain = SetupDomain();
                switch (access)
                {
                    case GeodatabaseAccess.Create:
                        IRuntimeCreate runtimeInstance = (IRuntimeCreate)doSomethingDomain.CreateInstanceAndUnwrap(
                            typeof(RuntimeCreate).Assembly.FullName, typeof(RuntimeCreate).FullName);
                        runtimeInstance.Run(filepath);
                        break;
                    case GeodatabaseAccess.Delete:

                        IRuntimeDelete runtimeDeleteInstance = (IRuntimeDelete)doSomethingDomain.CreateInstanceAndUnwrap(
                            typeof(RuntimeDelete).Assembly.FullName, typeof(RuntimeDelete).FullName);
                        runtimeDeleteInstance.Run(filepath);
                        break;

                    case GeodatabaseAccess.Open:
                    default:
                        throw new ArgumentOutOfRangeException("access");
                }
            }
            finally
            {
                if (doSomethingDomain != null)
                {
                    AppDomain.Unload(doSomethingDomain);
                }
            }
        }

        public static AppDomain SetupDomain()
        {
            // Construct and initialize settings for a second AppDomain.
            AppDomainSetup domainSetup = new AppDomainSetup();
            // The new domain copies the caller's application base, configuration file and name so
            // it finds the same assemblies and settings.
            domainSetup.ApplicationBase = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
            domainSetup.ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
            domainSetup.ApplicationName = AppDomain.CurrentDomain.SetupInformation.ApplicationName;
            domainSetup.LoaderOptimization = LoaderOptimization.MultiDomainHost;

            // Create the second AppDomain.
            AppDomain doSomethingDomain = AppDomain.CreateDomain("GeodatabaseDomain", null, domainSetup);
            // Loads this assembly, which holds RuntimeCreate and RuntimeDelete, into the new
            // domain up front.
            doSomethingDomain.Load(System.Reflection.Assembly.GetExecutingAssembly().FullName);
            return doSomethingDomain;
        }

    }

}
