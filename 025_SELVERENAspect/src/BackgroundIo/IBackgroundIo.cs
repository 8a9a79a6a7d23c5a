using System;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace SELVEREN.Aspect.BackgroundIo
{
  /// <summary>
  /// Classes that implement this interface will assist UI's in 
  ///  naming exports, defining the export directory, filtering the 
  ///  items to be exported, and providing a way to receive export 
  ///  progress and completion notifications
  /// </summary>
  public interface IBackgroundIo
  {
    /// <summary>
    /// Event that notifies consumers of the progress of the export
    /// </summary>
    event EventHandler<ProgressChangedEventArgs> ProgressChanged;

    /// <summary>
    /// Notifies those who are subscribed when a "status message" is created 
    /// which is something the user may want to know that the application is doing.
    /// </summary>
    event EventHandler<BackgroundIoStatusArgs> StatusMessageReceived;

    /// <summary>
    /// Event that notifies consumers that the export is completed
    /// </summary>
    event EventHandler<RunWorkerCompletedEventArgs> WorkCompleted;

    /// <summary>
    /// Event to proxy when there is an error in some background io implementation
    /// </summary>
    event EventHandler<BackgroundIoErrorArgs> ErrorOccured;

    /// <summary>
    /// Cancels the export.  Triggering the 
    /// consumer to get the WorkCompleted event 
    /// triggered.
    /// </summary>
    void CancelAsync();

    /// <summary>
    /// Indicates whether the export is running
    /// </summary>
    bool IsBusy { get; }

    /// <summary>
    /// Name of the file to export.  This may just be the base file name.
    /// The directory name will need to be appended.
    /// </summary>
    string Filename { get; set; }

    /// <summary>
    /// Directory in which to export the files.  Could also be a file path 
    /// depending on the implementation.
    /// </summary>
    string DirectoryName { get; set; }

    /// <summary>
    /// Runs the export as an async operation.
    /// </summary>
    void RunWorkerAsync();

    /// <summary>
    /// Runs the export as an async operation.
    /// </summary>
    void RunWorkerAsync(object args);

    /// <summary>
    /// Errors gathered during the run, exposed read-only.
    /// </summary>
    ReadOnlyCollection<BackgroundIoErrorArgs> Errors { get; }
    
    /// <summary>
    /// Whether existing output at the target file or directory may be replaced.
    /// </summary>
    bool Overwrite { get; set; }
  }
}
