using System;

namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// This class provides access to the environment on some 
    /// platforms and a simple interface to isolate platform-specific code.
    /// </summary>
    public class PeEnvironment
    {

        /// <summary>
        /// Reads the variable from the process environment.
        /// </summary>
        private static string getenvImpl(string name)
        {
            return Environment.GetEnvironmentVariable(name);
        }

        /// <summary>
        /// Gets an environment variable.
        /// </summary>
        /// <param name="name">An environment variable name.</param>
        /// <returns>The environment variable value, or null if the named value
        /// is not defined.</returns>
        public static string getenv(string name)
        {
            string value = null;
            // A null or empty name returns null without any lookup.
            if (name != null && name.Length > 0) {
                try {
                    value = getenvImpl(name);
                    // An empty value is reported as null, the same as an undefined variable.
                    if (value != null && value.Length == 0) {
                        value = null;
                    }
                }
                catch (System.MissingMethodException) {
                    value = null;
                }
            }
            return value;
        }
    }
}
