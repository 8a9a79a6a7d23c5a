/*
 * Hosts the application's page frame. It applies a custom theme, shows a loading page, and
 * switches pages when other components send navigation requests through the MVVM Light messenger.
 * Dialog messages from the same messenger are shown as message boxes, and the result is passed
 * back through the message's callback. Both handlers move work onto the window's dispatcher when
 * they are called from another thread. The window's size and position are throttled and saved to
 * application settings, and the saved placement is restored once the window source is ready.
 * Closing is cancelled while the shutdown service reports that shutdown cannot proceed.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Navigation;
using System.ComponentModel;
using System.Windows.Threading;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Properties;
using DevExpress.Xpf.Core;
using GalaSoft.MvvmLight.Messaging;
using HM.Galtenix;
using SELVEREN.Common.Logging;
using ReactiveUI;
using System.Reactive;
using System.Reactive.Linq;

namespace SELVEREN.Aspect.Desktop.Views
{
	public partial class MainWindow : DXWindow
	{
		public MainWindow()
		{
			// The theme is registered and applied before InitializeComponent, so the XAML-created
			// controls load with it.
			DevExpress.Xpf.Core.Theme theme = new DevExpress.Xpf.Core.Theme("Aspect", "DevExpress.Xpf.Themes.Aspect.v12.2");
			theme.AssemblyName = "DevExpress.Xpf.Themes.Aspect.v12.2";
			DevExpress.Xpf.Core.Theme.RegisterTheme(theme);
			DevExpress.Xpf.Core.ThemeManager.SetTheme(this, theme);
			this.InitializeComponent();
			// Both registrations are filtered by token, so only messages sent with
			// "NavigateRequest" or Notifications.NotifyUser reach these handlers.
			Messenger.Default.Register<NavigationRequest>(this, "NavigateRequest", OnNavigationRequestReceived);
			Messenger.Default.Register<DialogMessage>(this, Notifications.NotifyUser, HandleDialogMessage);
			this.pageFrame.Navigate(new LoadingPage());
			// Size and move events are reduced to Unit so that the two streams can be merged into
			// one "window changed" signal.
			var finishedSize = Observable.FromEventPattern<SizeChangedEventHandler, SizeChangedEventArgs>(h => SizeChanged += h, h => SizeChanged -= h)
				.Select(e => Unit.Default);
			var finishedPos = Observable.FromEventPattern<EventHandler, EventArgs>(h => LocationChanged += h, h => LocationChanged -= h)
				.Select(e => Unit.Default);
			// Throttle only lets an event through after 2 seconds without further changes. For
			// example, dragging the window for 5 seconds saves once, 2 seconds after the drag
			// stops.
			var finishedMoving = Observable.Merge(finishedSize, finishedPos)
				.Throttle(TimeSpan.FromSeconds(2), RxApp.DeferredScheduler);
			finishedMoving.Subscribe(_ => SavePlacement());
		}

		protected override void OnSourceInitialized(EventArgs e)
		{
			base.OnSourceInitialized(e);
			// This restores the placement saved by SavePlacement from the MenuWindowPosition
			// setting.
			WindowPlacement.SetPlacement(this, SELVEREN.Aspect.Desktop.Properties.Settings.Default.MenuWindowPosition);
		}

		private void HandleDialogMessage(DialogMessage message)
		{
			// MessageBox needs the UI thread; off that thread, Invoke blocks the caller until the
			// user answers and the callback has run.
			if (Dispatcher.CheckAccess())
			{
				MessageBoxResult result = MessageBox.Show(this, message.Content, message.Caption, message.Button);
				message.ProcessCallback(result);
			}
			else
			{
				Dispatcher.Invoke(DispatcherPriority.Normal, new Action(() => message.ProcessCallback(MessageBox.Show(this, message.Content, message.Caption, message.Button))));
			}
		}

		private void NavigateByRequest(NavigationRequest request)
		{
			if (request == NavigationRequest.ProjectList)
			{
				try
				{
					// If the folder is missing, a message is shown and no navigation happens; the
					// finally block still resets the cursor.
					if (Directory.Exists(Locations.DesktopProjects) == false)
					{
						MessageBox.Show("The project directory does not exist. Specify a new directory in the preferences screen.");
						return;
					}

					var viewModel = new ProjectListPage();
					this.pageFrame.Navigate(viewModel);
				}
				finally
				{
					this.Cursor = Cursors.Arrow;
				}
				return;
			}
			else if (request == NavigationRequest.CatalogList)
			{
				// Unlike the project branch, this branch logs exceptions and shows an error box
				// instead of letting them propagate.
				try
				{
					if (Directory.Exists(Locations.DesktopCatalogs) == false)
					{
						MessageBox.Show("The catalog directory does not exist. Specify a new directory in the preferences screen.");
						return;
					}
					var viewModel = new CatalogListPage();
					this.pageFrame.Navigate(viewModel);
				}
				catch (Exception ex)
				{
					ErrorLogger.Error(ex.Message, ex);
					MessageBox.Show(string.Format("Unable to open {0} Manager", SELVEREN.Aspect.Properties.Resources.MapObjectIdentifier), SELVEREN.Aspect.Properties.Resources.ProductName);
				}
				finally
				{
					this.Cursor = Cursors.Arrow;
				}
				return;
			}

			// Any other request is served by creating its PageType through a public parameterless
			// constructor.
			object page = Activator.CreateInstance(request.PageType);
			this.pageFrame.Navigate(page);
		}

		// After a frame is navigated, don't remember the previous page in journal/back history.
		private void OnFrameNavigated(object sender, NavigationEventArgs e)
		{
			this.pageFrame.NavigationService.RemoveBackEntry();
		}

		private void OnNavigationRequestReceived(NavigationRequest navRequest)
		{
			if (this.Dispatcher.CheckAccess())
			{
				NavigateByRequest(navRequest);
			}
			else
			{
				// Invoke is synchronous, so the sender waits until navigation on the UI thread has
				// finished.
				this.Dispatcher.Invoke(DispatcherPriority.Normal, new Action(() => this.NavigateByRequest(navRequest)));
			}
		}

		private void OnWindowClosing(Object sender, CancelEventArgs e)
		{
			if (!ShutdownService.ShutdownCanProceed())
			{
				e.Cancel = true;
			}
		}

		private void OnWindowLoaded(object sender, RoutedEventArgs e)
		{
			// The Reload notification only goes to LoadingViewModel recipients, which tells the
			// loading page to start its work.
			Messenger.Default.Send<NotificationMessage, LoadingViewModel>(new NotificationMessage(Notifications.Reload));
		}

		private void SavePlacement()
		{
			// Save persists the setting immediately, which is why the throttle in the constructor
			// limits how often this runs.
			SELVEREN.Aspect.Desktop.Properties.Settings.Default.MenuWindowPosition = WindowPlacement.GetPlacement(this);
			SELVEREN.Aspect.Desktop.Properties.Settings.Default.Save();
		}
	}
}
