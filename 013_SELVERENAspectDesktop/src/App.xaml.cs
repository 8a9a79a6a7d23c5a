/*
 * Startup either runs a one-shot icon-pack maintenance command and quits, or claims a named mutex
 * so that only one instance runs, builds the Ninject kernel, hooks domain-level exception handling
 * and opens the main window. Exit unloads the current catalog and project through that kernel,
 * releases the mutex only if this process acquired it, cleans up view models and disposes the
 * kernel. Both exception handlers log two known map-library exceptions as errors and keep running.
 * Any other exception is logged as fatal and closes the application.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using GalaSoft.MvvmLight;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Logging;
using Ninject;
using Ninject.Modules;
using Ninject.Syntax;

namespace SELVEREN.Aspect.Desktop
{
  /// <summary>
  /// Interaction logic for App.xaml
  /// </summary>
  public partial class App
  {
    /// <summary>
    /// Set only from WaitOne results, so true means this process holds the mutex; the exit handler
    /// releases it only in that case.
    /// </summary>
    private static bool _receivedSignal;

    /// <summary>
    /// Static initialization creates or opens the mutex the first time App is used. The name has no
    /// "Global\" prefix, so it is scoped to the user's session.
    /// </summary>
    private static readonly Mutex SingleInstanceMutex = new Mutex(true, "{A78469FF-6E08-43E9-A905-2FEF0632282D}");

    public static IKernel Kernel { get; private set; }

    static void LoadKernel()
    {
      var module = new AspectModule();
      Kernel = new StandardKernel(new INinjectModule[] { module });
    }

    private void OnApplicationExit(object sender, ExitEventArgs e)
    {
      if (Kernel != null)
      {
        // The catalog and project are unloaded before the kernel is disposed below, because both
        // are resolved from it.
        CatalogManager cm = Kernel.Get<CatalogManager>();

        if (cm != null)
        {
          cm.UnloadCurrentCatalog();
        }

        ProjectManager pm = Kernel.Get<ProjectManager>();

        if (pm != null)
        {
          pm.UnloadCurrentProject();
        }
      }

      if (_receivedSignal && SingleInstanceMutex != null)
      {
        SingleInstanceMutex.ReleaseMutex();
      }


      ViewModelLocator.Cleanup();

      if (Kernel != null)
      {
        Kernel.Dispose();
      }
    }

    private void OnApplicationStartup(object sender, StartupEventArgs e)
    {
      // Any argument switches to maintenance mode. An unrecognised argument still shuts down
      // without opening a window.
      if (e.Args.Length > 0)
      {
        // this check is for when we want to allow the inclusion of the iconpack on user machines
        if ("ipextract".Equals(e.Args[0]) && !IconPackExtractor.IconPackExists())
        {
          IconPackExtractor.ExtractIconPack();
        }
        
        if ("ipremove".Equals(e.Args[0]))
        {
          IconPackExtractor.RemoveIconPack();
        }

        Shutdown();
        return;
      }


      try
      {
        // A zero timeout makes this a non-blocking check.
        _receivedSignal = SingleInstanceMutex.WaitOne(TimeSpan.Zero, true);

        if (!_receivedSignal)
        {
          Process thisProc = Process.GetCurrentProcess();
          Process[] processArray = Process.GetProcessesByName(thisProc.ProcessName);

          // The count includes this process, so a failed wait only exits when another process with
          // the same name is running.
          if (processArray.Length > 1)
          {
            Shutdown();
            return;
          }
        }
      }
      catch (AbandonedMutexException exception)
      {
        // The previous holder ended without releasing the mutex; the wait is retried once, and the
        // app exits if it still fails.
        if (exception.Mutex != null)
        {
          exception.Mutex.ReleaseMutex();
        }
        _receivedSignal = SingleInstanceMutex.WaitOne(TimeSpan.Zero, true);
        if (!_receivedSignal)
        {
          Shutdown();
          return;
        }
      }

      // Early exits return before this line and leave Kernel null, which the exit handler checks.
      LoadKernel();

      AppDomain currentDomain = AppDomain.CurrentDomain;
      currentDomain.UnhandledException += OnDomainUnhandledException;
      StartupUri = new Uri("Views\\MainWindow.xaml", UriKind.Relative);
    }

    private void OnDispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
    {
      // Marking the exception handled keeps the dispatcher alive for the tolerated cases; fatal
      // cases close through DisplayErrorAndExit.
      e.Handled = true;

      // NullReferenceException happens only after the EditGeometry object finishes a valid edit. 
      if (e.Exception is NullReferenceException && e.Exception.StackTrace.Contains("ESRI.ArcGIS.Client.EditGeometry.UpdateVertexPosition"))
      {
        WriteHandledException(e.Exception);
        return;
      }

      // IndexOutOfRangeException happens occasionally when missing tiles are queried.
      if (e.Exception is IndexOutOfRangeException && e.Exception.StackTrace.Contains("ESRI.ArcGIS.Client.TiledLayer.LoadImage"))
      {
        WriteHandledException(e.Exception);
        return;
      }


      WriteFatalException(e.Exception);

      DisplayErrorAndExit();
    }

    private void OnDomainUnhandledException(object sender, UnhandledExceptionEventArgs e)
    {
      Exception fatalException = e.ExceptionObject as Exception;

      if (fatalException != null)
      {
        if (fatalException is NullReferenceException && fatalException.StackTrace.Contains("ESRI.ArcGIS.Client.EditGeometry.UpdateVertexPosition"))
        {
          WriteHandledException(fatalException);
          return;
        }

        // IndexOutOfRangeException happens occasionally when missing tiles are queried.
        if (fatalException is IndexOutOfRangeException && fatalException.StackTrace.Contains("ESRI.ArcGIS.Client.TiledLayer.LoadImage"))
        {
          WriteHandledException(fatalException);
          return;
        }


        WriteFatalException(fatalException);
      }
      
      // This also runs when the thrown object is not an Exception, in which case nothing is
      // logged.
      DisplayErrorAndExit();
    }

    private static void WriteFatalException(Exception exception)
    {
      // Logging may not be configured yet if the failure happens early, so it is set up here. If
      // that still leaves no logger, the exception is silently dropped.
      if (ErrorLogger.Logger == null)
      {
        AspectModule.ConfigureLogging();
      }

      if (ErrorLogger.Logger != null)
      {
        ErrorLogger.Fatal(exception.Message, exception);
      }
    }
    private static void WriteHandledException(Exception exception)
    {
      if (ErrorLogger.Logger == null)
      {
        AspectModule.ConfigureLogging();
      }

      if (ErrorLogger.Logger != null)
      {
        ErrorLogger.Error(exception.Message, exception);
      }
    }

    private void DisplayErrorAndExit()
    {
      MessageBox.Show("An unknown error has occurred. Velviza Aspect will now close.");

      Shutdown();
    }
  }
}
