/*
 * Bundles what one background run hands to DoInBackground: the worker's DoWorkEventArgs, the file
 * and directory names, and the run's argument.
 */
using System.ComponentModel;

namespace SELVEREN.Aspect.BackgroundIo
{
    public class BackgroundIoArgs
    {
        public DoWorkEventArgs DoWorkEventArgs { get; private set; }
        public string Filename { get; private set; }
        public string Directory { get; private set; }
        public object Argument { get; private set; }

        public BackgroundIoArgs(DoWorkEventArgs doWorkEventArgs, string filename, string directory)
        {
            DoWorkEventArgs = doWorkEventArgs;
            Filename = filename;
            Directory = directory;
            // Read once here, so doWorkEventArgs must not be null.
            Argument = doWorkEventArgs.Argument;
        }
    }
}
