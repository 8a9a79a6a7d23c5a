/*
 * Holds one static Ninject kernel built with AspectModule and resolves the screen view models from
 * it on demand.
 */
using SELVEREN.Aspect.Projects;
using Ninject;
using Ninject.Parameters;
using Ninject.Syntax;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class ViewModelLocator
    {
        static readonly StandardKernel InternalKernel;

        /// <summary>
        /// The static constructor runs once, before first use. Building the kernel loads
        /// AspectModule, which also configures logging.
        /// </summary>
        static ViewModelLocator()
        {
            InternalKernel = new StandardKernel(new AspectModule());
        }

        /// <summary>
        /// No view model type has a binding in AspectModule, so Ninject's implicit self-binding
        /// makes a new instance on each get. Callers keep the returned object when they need its
        /// state later.
        /// </summary>
        public static CollectionSettingsViewModel CollectionSettings
        {
            get { return InternalKernel.Get<CollectionSettingsViewModel>(); }
        }

        public static GpsSettingsViewModel GpsSettings
        {
            get { return InternalKernel.Get<GpsSettingsViewModel>(); }
        }

        public static IKernel Kernel
        {
            get { return InternalKernel; }
        }

        public static MainMenuViewModel MainMenu
        {
            get { return InternalKernel.Get<MainMenuViewModel>(); }
        }

        public static NewProjectViewModel NewProject
        {
            get { return InternalKernel.Get<NewProjectViewModel>(); }
        }

        public static OpenProjectViewModel OpenProject
        {
            get { return InternalKernel.Get<OpenProjectViewModel>(); }
        }

        public static SettingsViewModel Settings
        {
            get { return InternalKernel.Get<SettingsViewModel>(); }
        }
    }
}
