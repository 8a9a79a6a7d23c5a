/*
 * Builds file paths for XML layout templates and loads them into toolbar, detail view and advanced
 * list controls. A static constructor fixes the template root once, next to the running assembly.
 * Each LoadTemplate overload asks GetTemplatePath for the file matching the given orientation and
 * resolution and passes it to the control's LoadXml. It turns the caught file-access exceptions
 * into RescoTemplateLoadException, so callers can handle those failures as one type.
 */
using System;
using System.IO;
using System.Reflection;
using SELVEREN.Aspect.Mobile.UI.Views;
using Resco.Controls.AdvancedList;
using Resco.Controls.CommonControls;
using Resco.Controls.DetailView;

namespace SELVEREN.Aspect.Mobile.UI
{
    internal static class RescoTemplateLoader
    {
        /// <summary>
        /// Root folder, relative to the assembly's directory, that holds a resolution subfolder and
        /// then an orientation subfolder for the templates.
        /// </summary>
        private const string RelativeTemplatesPath = "UI\\Templates";
        private const string TemplateExtension = ".xml";
        private const string PortraitPathName = "Portrait";
        private const string LandscapePathName = "Landscape";
        private const string VgaPathName = "VGA";
        private const string QvgaPathName = "QVGA";
        /// <summary>
        /// One-letter orientation markers placed between the template name and the resolution in
        /// each file name.
        /// </summary>
        private const string PortraitPrefix = "P";
        private const string LandscapePrefix = "L";

        private static readonly string TemplateDirectoryPath;

        /// <summary>
        /// Runs once before first use, so every path this class builds shares one root taken from
        /// the assembly's location rather than the current directory.
        /// </summary>
        static RescoTemplateLoader()
        {
            // CodeBase is a file URI; its local path is the assembly's file.
            var executingPath = Path.GetDirectoryName( new Uri( Assembly.GetExecutingAssembly().GetName().CodeBase ).LocalPath );
            TemplateDirectoryPath = Path.Combine( executingPath, RelativeTemplatesPath );
        }

        /// <summary>
        /// Any resolution other than VGA goes to the QVGA folder, and any orientation other than
        /// Portrait goes to Landscape. Example: name "Main", Portrait, VGA gives
        /// &lt;root&gt;\VGA\Portrait\MainPVGA.xml, while Landscape, QVGA gives
        /// &lt;root&gt;\QVGA\Landscape\MainLQVGA.xml. The path is only built here and is not
        /// checked for existence.
        /// </summary>
        private static string GetTemplatePath( string templateName, Orientation orientation, Resolution resolution )
        {
            var resolutionPathName = resolution == Resolution.VGA ? VgaPathName : QvgaPathName;
            var orientationPathName = orientation == Orientation.Portrait ? PortraitPathName : LandscapePathName;
            var orientationPrefix = orientation == Orientation.Portrait ? PortraitPrefix : LandscapePrefix;
            var templateFileName = templateName
                                   + orientationPrefix
                                   + resolutionPathName
                                   + TemplateExtension;

            var templatePath = Path.Combine( TemplateDirectoryPath, resolutionPathName );
            templatePath = Path.Combine( templatePath, orientationPathName );
            templatePath = Path.Combine( templatePath, templateFileName );
            return templatePath;
        }

        public static void LoadTemplate( ToolbarControl toolbar, string templateName, Orientation orientation, Resolution resolution )
        {
            // Only these three exception kinds are wrapped; anything else LoadXml throws passes
            // through unchanged.
            try
            {
                toolbar.LoadXml( GetTemplatePath( templateName, orientation, resolution ) );
            }
            catch( FileNotFoundException ex )
            {
                // The new exception carries the caught exception's message and its inner
                // exception.
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
            catch( IOException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
            catch( UnauthorizedAccessException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
        }

        /// <summary>
        /// Same path lookup and exception wrapping as the toolbar overload, applied to a detail
        /// view.
        /// </summary>
        public static void LoadTemplate( DetailView detailView, string templateName, Orientation orientation, Resolution resolution )
        {
            try
            {
                detailView.LoadXml( GetTemplatePath( templateName, orientation, resolution ) );
            }
            catch( FileNotFoundException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
            catch( IOException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
            catch( UnauthorizedAccessException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
        }

        /// <summary>
        /// Same again for an advanced list.
        /// </summary>
        public static void LoadTemplate( AdvancedList advancedList, string templateName, Orientation orientation, Resolution resolution )
        {
            try
            {
                advancedList.LoadXml( GetTemplatePath( templateName, orientation, resolution ) );
            }
            catch( FileNotFoundException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
            catch( IOException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
            catch( UnauthorizedAccessException ex )
            {
                throw new RescoTemplateLoadException( ex.Message, ex.InnerException );
            }
        }
    }
}
