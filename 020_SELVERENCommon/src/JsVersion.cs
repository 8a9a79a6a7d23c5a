/*
 * A version value with major, minor and patch parts, a build type and a build number. It is
 * decoded from a four-part System.Version whose revision packs the build type (by ten-thousands
 * band) together with the build number. The value converts back to a System.Version or a
 * semantic-version string. Equality and hashing use all five parts.
 */
using System;

namespace SELVEREN.Common
{
    public class JsVersion
    {
        public JsVersion(int major, int minor, int patch, BuildType buildType, int buildNumber)
        {
            Major = major;
            Minor = minor;
            Patch = patch;
            BuildType = buildType;
            BuildNumber = buildNumber;
        }

        public int BuildNumber { get; private set; }

        public BuildType BuildType { get; private set; }

        public int Major { get; private set; }

        public int Minor { get; private set; }

        public int Patch { get; private set; }

        public Version Version => new Version(Major, Minor, Patch, BuildNumber);

        public string SemanticVersion
        {
            get
            {
                // Examples: 1.2.3 Beta 7 gives "1.2.3-beta.7", and 1.2.3 Release gives "1.2.3". A
                // BuildType value outside the four cases throws.
                var versionPart = $"{Major}.{Minor}.{Patch}";

                switch (BuildType)
                {
                    case BuildType.Development:
                        return versionPart + $"-{"dev"}.{BuildNumber}";
                    case BuildType.Alpha:
                        return versionPart + $"-{"alpha"}.{BuildNumber}";
                    case BuildType.Beta:
                        return versionPart + $"-{"beta"}.{BuildNumber}";
                    case BuildType.Release:
                        return versionPart;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
        }

        /// <summary>
        /// The version in the assembly's file version attribute, or its assembly version without one.
        /// </summary>
        public static JsVersion FromFileVersion(System.Reflection.Assembly assembly)
        {
            var attribute = (System.Reflection.AssemblyFileVersionAttribute)Attribute.GetCustomAttribute(assembly, typeof(System.Reflection.AssemblyFileVersionAttribute));
            // new Version throws on text that is not a version. A two-part string such as "1.2"
            // leaves Build and Revision at -1, which yields Patch -1 and a Development build
            // numbered -1.
            return FromAssemblyVersion(attribute != null ? new Version(attribute.Version) : assembly.GetName().Version);
        }

        public static JsVersion FromAssemblyVersion(Version version)
        {
            // The assembly's Build field becomes Patch, and Revision is split into build type and
            // build number by the same bands.
            return new JsVersion(version.Major, version.Minor, version.Build, GetBuildType(version.Revision), GetBuildNumber(version.Revision));
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Requires the exact same runtime type, so a subclass instance never equals a plain
            // JsVersion with the same parts.
            return obj.GetType() == GetType() && Equals((JsVersion)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Folds all five parts in with a multiplier of 397. Unchecked lets the product
                // wrap on overflow instead of throwing.
                var hashCode = BuildNumber;
                hashCode = (hashCode * 397) ^ (int)BuildType;
                hashCode = (hashCode * 397) ^ Major;
                hashCode = (hashCode * 397) ^ Minor;
                hashCode = (hashCode * 397) ^ Patch;
                return hashCode;
            }
        }

        protected bool Equals(JsVersion other)
        {
            return BuildNumber == other.BuildNumber && BuildType == other.BuildType && Major == other.Major && Minor == other.Minor && Patch == other.Patch;
        }

        private static int GetBuildNumber(int assemblyBuildNumber)
        {
            // Bands: 20000–29999 is alpha, 30000–39999 is beta, and 40000–49999 is release, each
            // with the band's start subtracted. Any other value of 10000 or more loses 10000
            // (12345 gives 2345, 50007 gives 40007). Values below 10000 pass through unchanged.
            if (assemblyBuildNumber >= 20000 && assemblyBuildNumber < 30000)
                return assemblyBuildNumber - 20000;

            if (assemblyBuildNumber >= 30000 && assemblyBuildNumber < 40000)
                return assemblyBuildNumber - 30000;

            if (assemblyBuildNumber >= 40000 && assemblyBuildNumber < 50000)
                return assemblyBuildNumber - 40000;

            if (assemblyBuildNumber >= 10000)
                return assemblyBuildNumber - 10000;

            return assemblyBuildNumber;
        }

        /// <summary>
        /// Must use the same bands as GetBuildNumber. Everything outside the alpha, beta and
        /// release bands, including values of 50000 and up, counts as Development.
        /// </summary>
        private static BuildType GetBuildType(int assemblyBuildNumber)
        {
            if (assemblyBuildNumber >= 20000 && assemblyBuildNumber < 30000)
                return BuildType.Alpha;

            if (assemblyBuildNumber >= 30000 && assemblyBuildNumber < 40000)
                return BuildType.Beta;

            if (assemblyBuildNumber >= 40000 && assemblyBuildNumber < 50000)
                return BuildType.Release;

            return BuildType.Development;
        }
    }
}
