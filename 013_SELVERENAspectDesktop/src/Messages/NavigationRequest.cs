/*
 * Pairs a display name with a page type to describe a navigation target, and exposes one lazily
 * built shared instance per known page through static properties. Values are set only in the
 * constructor, and Equals, the == and != operators and GetHashCode all use both the page type and
 * the name, so two requests match only when both agree.
 */
using System;

namespace SELVEREN.Aspect.Desktop.Messages
{
    using SELVEREN.Aspect.Desktop.Views;

    public class NavigationRequest
    {
        #region Class members
        public const string TOKEN = "NavigateRequest";

        /// <summary>
        /// Each backing field stays null until its property is first read. After that, the property
        /// returns that same instance on every later read.
        /// </summary>
        private static NavigationRequest _about;
        private static NavigationRequest _applicationInstallRequest;
        private static NavigationRequest _catalogList;
        private static NavigationRequest _licensingRequest;
        private static NavigationRequest _mainMenuRequest;
        private static NavigationRequest _mobileDeployment;
        private static NavigationRequest _preferences;
        private static NavigationRequest _projectList;
        private static NavigationRequest _updates;
        #endregion

        #region Constructors and Destructors

        public NavigationRequest(string name, Type pageType)
        {
            this.Name = name;
            this.PageType = pageType;
        }

        #endregion Constructors and Destructors

        #region Public properties

        public static NavigationRequest About
        {
            get
            {
                return _about ?? (_about = new NavigationRequest("About", typeof(AboutPage)));
            }
        }

        public static NavigationRequest CatalogList
        {
            get
            {
                // Shares the name "Updates" with ProjectList and Updates, but the page types
                // differ, so Equals still tells the three apart.
                return _catalogList ?? (_catalogList = new NavigationRequest("Updates", typeof(CatalogListPage)));
            }
        }

        public static NavigationRequest Licensing
        {
            get
            {
                return _licensingRequest ?? (_licensingRequest = new NavigationRequest("Licensing", typeof(ActivationPage)));
            }
        }

        public static NavigationRequest MainMenu
        {
            get
            {
                return _mainMenuRequest ?? (_mainMenuRequest = new NavigationRequest("Main Menu", typeof(MenuPage)));
            }
        }

        public static NavigationRequest MobileApps
        {
            get
            {
                return _mobileDeployment ?? (_mobileDeployment = new NavigationRequest("Mobile Apps", typeof(MobileAppsPage)));
            }
        }

        public static NavigationRequest MobileInstall
        {
            get
            {
                return _applicationInstallRequest ?? (_applicationInstallRequest = new NavigationRequest("Mobile Install", typeof(MobileInstallPage)));
            }
        }

        public static NavigationRequest Preferences
        {
            get
            {
                return _preferences ?? (_preferences = new NavigationRequest("Preferences", typeof(PreferencesPage)));
            }
        }

        public static NavigationRequest ProjectList
        {
            get
            {
                return _projectList ?? (_projectList = new NavigationRequest("Updates", typeof(ProjectListPage)));
            }
        }

        public static NavigationRequest Updates
        {
            get
            {
                return _updates ?? (_updates = new NavigationRequest("Updates", typeof(UpdatePage)));
            }
        }

        public Type PageType { get; private set; }

        #endregion Public properties

        #region Protected properties

        /// <summary>
        /// Readable only here and in derived classes, yet it still takes part in Equals and
        /// GetHashCode.
        /// </summary>
        protected string Name { get; private set; }

        #endregion Protected properties

        #region Members / overrides of object

        /// <summary>
        /// object.Equals returns true when both sides are null and false when only one is;
        /// otherwise it calls the virtual Equals(object) override below.
        /// </summary>
        public static bool operator ==(NavigationRequest left, NavigationRequest right)
        {
            return object.Equals(left, right);
        }

        public static bool operator !=(NavigationRequest left, NavigationRequest right)
        {
            return !object.Equals(left, right);
        }

        public override bool Equals(object obj)
        {
            if (object.ReferenceEquals(null, obj))
            {
                return false;
            }
            if (object.ReferenceEquals(this, obj))
            {
                return true;
            }
            // Requires the exact runtime type, so a derived-class instance passed as object equals
            // this one only when it is the very same reference.
            if (obj.GetType() != typeof(NavigationRequest))
            {
                return false;
            }
            return Equals((NavigationRequest)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Unchecked lets the multiplication wrap on overflow instead of throwing.
                // Multiplying the page type hash by 397 before the XOR keeps the two hashes from
                // being combined symmetrically. A null member contributes 0.
                return (this.PageType != null ? this.PageType.GetHashCode() : 0) * 397 ^ (this.Name != null ? this.Name.GetHashCode() : 0);
            }
        }

        #endregion

        /// <summary>
        /// Reached from Equals(object) after the exact-type check. A derived instance passed here
        /// directly skips that check and is compared by members only.
        /// </summary>
        public bool Equals(NavigationRequest other)
        {
            if (object.ReferenceEquals(null, other))
            {
                return false;
            }
            if (object.ReferenceEquals(this, other))
            {
                return true;
            }
            // object.Equals on each member treats two nulls as equal, which matches GetHashCode
            // mapping a null member to 0.
            return object.Equals(other.PageType, this.PageType) && object.Equals(other.Name, this.Name);
        }
    }
}
