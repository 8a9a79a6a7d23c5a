/*
 * Keeps one process-wide data-home directory and builds file paths under it. Calling setDataHome
 * replaces any cached value and stops the environment lookup. Otherwise the first getDataHome call
 * reads PEDATAHOME and caches the result, even when it is null. getPath joins the data home,
 * optional dir and sub_dir, the dataset name and an extension, and returns null when no data home
 * is known.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    public class PeDataHome
    {
        private static bool mInit = false;
        private static String mDataHome = null;

        public static void setDataHome(String dataHome)
        {
            mDataHome = dataHome;
            mInit = true;
        }

        public static String getDataHome()
        {
            if (!mInit)
            {
                mInit = true;
                mDataHome = PeEnvironment.getenv("PEDATAHOME");
            }
            return mDataHome;
        }

        // dataset_name may be in the form of dataset_name/file_name
        internal static String getPath(String dir, String sub_dir,
                  String dataset_name, String ext)
        {
            // Forward slashes work as separators on every platform.
            String sep = "/";
            String path = "";
            String fname = "";

            String datahome = getDataHome();
            if (datahome == null)
            {
                return null;
            }

            // The "dataset_" prefix is matched case-insensitively but cut from the original text,
            // so "Dataset_geoid/a" becomes "geoid/a".
            String lname = dataset_name.ToLower();
            if (lname.StartsWith("dataset_"))
            {
                fname = dataset_name.Substring(8);
            }
            else
            {
                fname = dataset_name;
            }

            // A backslash in the dataset name is taken as a separator too.
            fname = fname.Replace("\\", sep);

            path = datahome;
            if (dir != null && dir.Length > 0)
            {
                path = path + sep + dir;
            }
            if (sub_dir != null && sub_dir.Length > 0)
            {
                path = path + sep + sub_dir;
            }
            path = path + sep + fname;

            if (ext != null && ext.Length > 0)
            {
                String st = ext;
                if (!st.StartsWith("."))
                {
                    st = "." + ext;
                }
                // The extension is accepted with or without its dot and added only once: with ext
                // "txt", "a.txt" stays "a.txt".
                if (!path.EndsWith(st))
                {
                    path = path + st;
                }
            }
            return path;
        }
    }
}
