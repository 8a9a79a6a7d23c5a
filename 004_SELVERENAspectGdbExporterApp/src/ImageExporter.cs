/*
 * Writes every image attached to the project's features out as separate files, one subfolder per
 * feature type, while reporting status, progress and errors through the background base class.
 * DoInBackground prepares an output folder, walks the feature list, gathers JPEG, BMP, GIF and PNG
 * attributes for features whose type passes the filter, picks a unique file name for each and
 * saves it. Missing images and failed saves are reported without stopping the run, and a closing
 * status gives the count of saved files.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Aspect.Projects.Csv;
using SELVEREN.Common;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.GdbExporterApp
{
    public class ImageExporter : ProjectExporter
    {
        /// <summary>
        /// Interface to project storage.
        /// </summary>
        private readonly IProjectStorage _projectStorage;

        /// <summary>
        /// Initializes a new instance of the <see cref="ImageExporter"/> class.
        /// </summary>
        /// <param name="projectStorage">The project storage.</param>
        public ImageExporter(IProjectStorage projectStorage)
        {
            _projectStorage = projectStorage;
        }

        /// <summary>
        /// Background exporter.
        /// </summary>
        /// <param name="e">The <see cref="SELVEREN.Aspect.BackgroundIo.BackgroundIoArgs"/> instance containing the event data.</param>
        protected override void DoInBackground(BackgroundIoArgs e)
        {
            //
            //  Setup the output directory
            //
            if (!Directory.Exists(DirectoryName))
                Directory.CreateDirectory(DirectoryName);

            // The output folder name is the export filename with every period removed and then
            // trimmed, so "Survey.gdb" becomes "Surveygdb".
            var imagesPath = Path.Combine(DirectoryName, Filename.Replace(".", string.Empty).Trim());

            if (!Directory.Exists(imagesPath))
                Directory.CreateDirectory(imagesPath);
            else if (Overwrite)
            {
                // With Overwrite set, earlier output is wiped before the run rather than merged.
                Directory.Delete(imagesPath, recursive: true);
                Directory.CreateDirectory(imagesPath);
            }
            else
            {
                // Without Overwrite, an existing folder stops the export before anything is
                // written.
                ReportError(new BackgroundIoErrorArgs(
                    "Export directory already exists and the exporter has not been configured to overwrite data", 
                    BackgroundIoErrorCode.FileCreateFailed));
               
                return;
            }
            
            ReportStatus("Beginning export to" +
                            Environment.NewLine + "\t" +
                            imagesPath);

            //
            //  Get the features from the project
            //
            var features = _projectStorage.GetFeatureList();
            
            // A null list ends the export with an error; an empty one runs through and reports
            // that no images were exported.
            if (features == null)
            {
                ReportError(new BackgroundIoErrorArgs("No images found in the project", BackgroundIoErrorCode.NoDataToExport));
                return;
            }

            // index counts every feature, filtered or not, for progress; exportedCount counts only
            // successful saves for the closing message.
            int index = 0;
            int exportedCount = 0;

            foreach (var spatialFeature in features)
            {
                var label = _projectStorage.GetFeatureLabel(spatialFeature.Key);

                ++index;

                // A null type list means no filter, so every feature type is exported.
                if (ExportPartTypeList == null || ExportPartTypeList.Contains(spatialFeature.FeatureType.Name))
                {
                    var images = new List<ImageAttribute>();

                    var jpegImages = spatialFeature.GetDataTags<JpegImageAttribute>(_projectStorage);
                    var bmpImages = spatialFeature.GetDataTags<BmpImageAttribute>(_projectStorage);
                    var gifImages = spatialFeature.GetDataTags<GifImageAttribute>(_projectStorage);
                    var pngImages = spatialFeature.GetDataTags<PngImageAttribute>(_projectStorage);


                    // A null result for any format is skipped so the other formats still export.
                    if (jpegImages != null)
                        images.AddRange(jpegImages);
                    if (bmpImages != null)
                        images.AddRange(bmpImages);
                    if (gifImages != null)
                        images.AddRange(gifImages);
                    if (pngImages != null)
                        images.AddRange(pngImages);

                    foreach (var image in images)
                    {
                        var imageAttribute = image;

                        // Skip attributes without an image file
                        if (imageAttribute.Value != null)
                        {
                            // Each feature type gets its own subfolder, created on first use.
                            var partPath = Path.Combine(imagesPath, spatialFeature.FeatureType.Name);

                            if (!Directory.Exists(partPath))
                            {
                                Directory.CreateDirectory(partPath);
                            }

                            //
                            //  Form the image filename
                            //
                            var format = GetExtension(imageAttribute.DataType);

                            // The base name is the feature's label text or, when there is no
                            // label, the image attribute's name, with invalid characters removed.
                            var filename = (label == null ? HelperMethods.RemoveInvalidCharacters(imageAttribute.Name) : HelperMethods.RemoveInvalidCharacters(label.Text));
                            var hasPeriod = false;

                            // A name that already holds a period gets the extension appended
                            // first, so ChangeExtension below only swaps that added part instead
                            // of cutting the name: label "Pole 1.5" gives "Pole 1.5.jpg", while
                            // "Pole" becomes "Pole.jpg" through ChangeExtension alone.
                            if (filename.Contains('.'))
                            {
                                hasPeriod = true;
                                filename = filename + "." + format;
                            }

                            var exportfilepath = Path.Combine(partPath, filename);
                            exportfilepath = Path.ChangeExtension(exportfilepath, format);

                            // The counter is raised before use, so the first clash gives " (2)"
                            // and later ones count up: "Pole.jpg", then "Pole (2).jpg", "Pole
                            // (3).jpg"; with a period the suffix goes in front of the extension,
                            // as in "Pole 1.5 (2).jpg".
                            var dupCounter = 1;
                            while (File.Exists(exportfilepath))
                            {
                                dupCounter ++;
                                if (hasPeriod)
                                {
                                    var fileNameNew = filename.Replace("." + format, " (" + (dupCounter) + ")." + format);
                                    exportfilepath = Path.Combine(partPath, fileNameNew);
                                }   
                                else
                                    exportfilepath = Path.ChangeExtension(Path.Combine(partPath, filename + " (" + dupCounter + ")"), format);

                            }

                            //
                            //  Export the image
                            //
                            try
                            {
                                // A save failure is reported and the loop moves on to the next
                                // image; the count rises only on success.
                                imageAttribute.Save(exportfilepath, Overwrite);
                                ++exportedCount;
                            }
                            catch (Exception exception)
                            {
                                ReportError(new BackgroundIoErrorArgs(
                                    string.Format(
                                        "Failed to save image {0} to location: {1}",
                                        imageAttribute.Name,
                                        exportfilepath),
                                        exception,
                                        BackgroundIoErrorCode.FileCreateFailed));
                            }

                            // Skips the missing-image report below, which applies only to
                            // attributes with no value.
                            continue;
                        }

                        // An attribute without a value is reported only when the feature has a
                        // label; without one it is passed over silently.
                        if (label != null)
                        {
                            var debugInfo = string.Format("Image may be corrupt or gone on part {0} {1} {2}", spatialFeature.Key.Id, spatialFeature.Key.ClientId, label.Text);
                            ErrorLogger.Debug(debugInfo);
                            
                            ReportError(new BackgroundIoErrorArgs(
                                string.Format(
                                    "Failed to export image on {0}",
                                    label.Text),
                    
                                    BackgroundIoErrorCode.NoDataToExport));
                        }
                       
                    }
                }
                // Progress is the share of features visited, for example 3 of 8 gives 37 after
                // truncation.
                ReportProgress((int)(((double)index / (double)features.Count) * 100.0));
            }

            // Picks the wording for zero, one or many saved images.
            if (exportedCount == 0)
            {
                ReportStatus("Image export completed, but no images were exported.");
            }
            else if (exportedCount == 1)
            {
                ReportStatus("Export completed! 1 image was exported.");
            }
            else
            {
                ReportStatus(string.Format("Export completed! {0} images were exported.", exportedCount));
            }
        }

        /// <summary>
        /// Gets the file extension based on the data type.
        /// </summary>
        /// <param name="dataType">Type of the data.</param>
        /// <returns></returns>
        /// <exception cref="System.ArgumentOutOfRangeException">dataType</exception>
        private string GetExtension(AttributeDataType dataType)
        {
            // Any data type other than the four image formats throws; because the call sits
            // outside the save try block, that exception leaves DoInBackground.
            switch (dataType)
            {
                case AttributeDataType.Jpeg:
                    return "jpg";

                case AttributeDataType.Bmp:
                    return "bmp";

                case AttributeDataType.Gif:
                    return "gif";

                case AttributeDataType.Png:
                    return "png";

                default:
                    throw new ArgumentOutOfRangeException("dataType");
            }
            
        }
    }
}
