/*
 * Lists the deployable mobile applications and keeps each entry's installed version, serial number
 * and product level in step with the attached handheld device. The constructor fills the list once
 * from the deployable finder, then subscribes to device availability changes and to Reload
 * notifications; both lead to RefreshHandheldInstallState, which re-reads the device's installed
 * applications when one is present and resets every entry when none is. The deploy and
 * change-serial commands install nothing themselves: each sends a navigation request to the mobile
 * install page, followed by a payload message that tells that page what to do. Cleanup unhooks the
 * device event and detaches the device.
 */
using System;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Windows;
using System.Windows.Input;
using DevExpress.Xpf.Ribbon;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Common.Licensing;
using SELVEREN.MobileBridge;
using SELVEREN.MobileBridge.MobileDevice;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public class MobileAppsViewModel : PageViewModel
	{
		private readonly DeployableApplicationFinder _deployableApplicationFinder;
		private readonly InstalledApplicationFinder _installedApplicationFinder;
		private readonly PrerequisiteManager _prerequisiteManager;
		private readonly LicenseProvider<AspectLicense> _mobileLicenseProvider;
		private readonly IWindowsMobileDevice _windowsMobileDevice;
		/// <summary>
		/// Set by DeployApplication just before the deploy payload is built; nothing else in this
		/// class reads it.
		/// </summary>
		private DeployableApplication _appToDeploy;
		private ICommand _changeSerialNumberCommand;
		private ICommand _deployCommand;
		/// <summary>
		/// Rebuilt from a fresh device scan on each refresh while a device is available, and set to
		/// null when none is.
		/// </summary>
		private HandheldInstallState _handheldInstallState;
		private readonly ObservableCollection<ApplicationViewModel> _applications = new ObservableCollection<ApplicationViewModel>();

		[SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope", Justification = "We are handing off the disposing of the object")]
		public MobileAppsViewModel(IWindowsMobileDevice windowsMobileDevice, DeployableApplicationFinder deployableApplicationFinder,
			InstalledApplicationFinder installedApplicationFinder, PrerequisiteManager prerequisiteManager,
			[Named("WindowsMobile")] LicenseProvider<AspectLicense> mobileLicenseProvider)
			: base(true)
		{
			if (windowsMobileDevice == null)
			{
				throw new ArgumentNullException("windowsMobileDevice");
			}

			if (deployableApplicationFinder == null)
			{
				throw new ArgumentNullException("deployableApplicationFinder");
			}

			if (installedApplicationFinder == null)
			{
				throw new ArgumentNullException("installedApplicationFinder");
			}

			if (prerequisiteManager == null)
			{
				throw new ArgumentNullException("prerequisiteManager");
			}

			if (mobileLicenseProvider == null)
			{
				throw new ArgumentNullException("mobileLicenseProvider");
			}

			_windowsMobileDevice = windowsMobileDevice;
			_deployableApplicationFinder = deployableApplicationFinder;
			_installedApplicationFinder = installedApplicationFinder;
			_prerequisiteManager = prerequisiteManager;
			_mobileLicenseProvider = mobileLicenseProvider;
			_windowsMobileDevice.DeviceAvailabilityChanged += OnDeviceAvailabilityChanged;

			// The finder must search before DeployableApplications is enumerated. The list is
			// built only here, so applications that appear later are not shown until a new
			// instance is created.
			_deployableApplicationFinder.FindDeployableApplications();
			foreach (DeployableApplication app in _deployableApplicationFinder.DeployableApplications)
			{
				_applications.Add(new ApplicationViewModel(app.Name, app.DisplayVersion));
			}

			// The constructor never refreshes install state itself, so the per-device columns stay
			// as created until a device availability change or a Reload notification arrives.
			Messenger.Default.Register<NotificationMessage>(this, HandleNotificationMessage);
		}

		public ObservableCollection<ApplicationViewModel> Applications
		{
			get
			{
				return _applications;
			}
		}

		public ICommand ChangeSerialNumberCommand
		{
			get
			{
				// Created on first access and cached, so every binding gets the same command
				// instance.
				return _changeSerialNumberCommand ?? (_changeSerialNumberCommand = new RelayCommand<ApplicationViewModel>(ChangeSerialNumber, CanChangeSerialNumber));
			}
		}

		public string CurrentHandheldVersion
		{
			get;
			private set;
		}

		public ICommand DeployCommand
		{
			get
			{
				return _deployCommand ?? (_deployCommand = new RelayCommand<ApplicationViewModel>(DeployApp, CanDeploy));
			}
		}

		public Window ParentWindow
		{
			get;
			set;
		}

		public override bool CanNavigateAway()
		{
			return true;
		}

		public override void Cleanup()
		{
			if (_windowsMobileDevice != null)
			{
				_windowsMobileDevice.DeviceAvailabilityChanged -= OnDeviceAvailabilityChanged;
				_windowsMobileDevice.Detach();
			}

			base.Cleanup();
		}

		public DeployableApplication GetDeployableApplicationInfo(string applicationName)
		{
			return _deployableApplicationFinder.GetDeployableApplicationFromList(applicationName);
		}

		private bool CanChangeSerialNumber(ApplicationViewModel viewModel)
		{
			// "Unavailable" is the placeholder that RefreshHandheldInstallState writes, so this
			// check must use the same literal; an entry with a real serial, e.g. one read from a
			// stored license, enables the command.
			return !string.IsNullOrEmpty(viewModel.SerialNumber) && (viewModel.SerialNumber != "Unavailable");
		}

		private bool CanDeploy(ApplicationViewModel applicationViewModel)
		{
			// Depends only on the device, so it is re-evaluated when OnDeviceAvailabilityChanged
			// asks WPF to requery commands.
			return _windowsMobileDevice.DeviceAvailable;
		}

		private void ChangeSerialNumber(ApplicationViewModel viewModel)
		{
			// The install page is requested first, then the payload tells it to change the serial;
			// this payload names no application.
			Messenger.Default.Send(NavigationRequest.MobileInstall, "NavigateRequest");

			var payload = new MobileInstallPayload() { Action = MobileInstallAction.ChangeSerial };
			Messenger.Default.Send(new GenericMessage<MobileInstallPayload>(payload), PayloadTokens.MobileInstall);
		}

		private void DeployApp(ApplicationViewModel applicationViewModel)
		{
			DeployApplication(applicationViewModel.Name);
		}

		private void DeployApplication(string applicationName)
		{
			DeployableApplication deployableApplication;

			try
			{
				// A missing prerequisite is shown in a message box and ends deployment here, so no
				// navigation or payload is sent.
				deployableApplication = GetDeployableApplication(applicationName);
			}
			catch (MissingPrerequisiteException ex)
			{
				System.Windows.Forms.MessageBox.Show(ex.Message);
				return;
			}			

			_appToDeploy = deployableApplication;

			Messenger.Default.Send(NavigationRequest.MobileInstall, "NavigateRequest");

			var payload = new MobileInstallPayload { ApplicationToDeply = _appToDeploy, Action = MobileInstallAction.Deploy };
			Messenger.Default.Send(new GenericMessage<MobileInstallPayload>(payload), PayloadTokens.MobileInstall);
		}

		private DeployableApplication GetDeployableApplication(string applicationName)
		{
			DeployableApplication app = _deployableApplicationFinder.GetDeployableApplicationFromList(applicationName);
			if (app != null)
			{
				// Each call re-queries the prerequisite list and marks the application's own cab
				// as NotInstalled before any checks run.
				app.Prerequisites = _prerequisiteManager.GetPrerequisitesList(app);
				app.Cab.CabInstallState = SmartCabInstallState.NotInstalled;

				foreach (SmartDeviceCab cab in app.Prerequisites)
				{
					// Each prerequisite cab must exist on disk; the first one missing throws with
					// both the application and prerequisite names.
					if (!File.Exists(cab.FullCabPath))
					{
						throw new MissingPrerequisiteException(string.Format("Unable to install {0}. The {1} prerequisite is missing.", app.Name, cab.DisplayName));
					}
				}

				return app;
			}

			return null;
		}

		private void HandleNotificationMessage(NotificationMessage message)
		{
			if (message.Notification == Notifications.Reload)
			{
				RefreshHandheldInstallState();
			}
		}

		private void OnDeviceAvailabilityChanged(object sender, MobileDeviceAvailabilityChangedEventArgs e)
		{
			if (e.MobileDeviceAvailable)
			{
				RefreshHandheldInstallState();
				// Command availability depends on DeviceAvailable, so CanExecute is requeried on
				// the application's dispatcher. The else branch does the same work.
				Application.Current.Dispatcher.Invoke(new Action(CommandManager.InvalidateRequerySuggested)); // Make the commands executable
			}
			else
			{
				RefreshHandheldInstallState();
				Application.Current.Dispatcher.Invoke(new Action(CommandManager.InvalidateRequerySuggested));
			}
		}

		private void RefreshHandheldInstallState()
		{
			if (_windowsMobileDevice.DeviceAvailable)
			{
				// Find installed applications
				_installedApplicationFinder.FindInstalledApplications();
				// Snapshot of what the device reports now; each list entry is checked against it
				// by name.
				_handheldInstallState = new HandheldInstallState(_installedApplicationFinder.InstalledApplications);

				foreach (ApplicationViewModel applicationViewModel in _applications)
				{
					bool isAppInstalled = _handheldInstallState.IsAppInstalled(applicationViewModel.Name);

					// Now determine installed version of the app
					if (isAppInstalled)
					{
						string installedVersion = _handheldInstallState.GetAppDisplayVersion(applicationViewModel.Name);
						applicationViewModel.InstalledVersion = installedVersion;
						// Overwritten for each installed entry, so it ends up with the version of
						// the last installed application in list order.
						CurrentHandheldVersion = installedVersion;

						// The stored license is read once per installed entry. With no license,
						// ProductLevel and SerialNumber keep their earlier values; a license with
						// an empty serial shows "Unavailable".
						AspectLicense mobileLicense = _mobileLicenseProvider.GetStoredLicense();
						if (mobileLicense != null)
						{
							applicationViewModel.ProductLevel = mobileLicense.ProductLevel;
							applicationViewModel.SerialNumber =
								(!string.IsNullOrEmpty(mobileLicense.SerialNumber)) ? mobileLicense.SerialNumber : "Unavailable";
						}
					}
					else
					{
						// Entries not installed on the device are reset, which also disables the
						// change-serial command for them.
						applicationViewModel.InstalledVersion = "Not installed on device.";
						applicationViewModel.SerialNumber = "Unavailable";
						applicationViewModel.ProductLevel = AspectProductLevel.Unset;
					}
				}
			}
			else
			{
				// With no device, every entry gets the same reset values.
				_handheldInstallState = null;

				foreach (ApplicationViewModel applicationViewModel in _applications)
				{
					applicationViewModel.InstalledVersion = "No device connected.";
					applicationViewModel.SerialNumber = "Unavailable";
					applicationViewModel.ProductLevel = AspectProductLevel.Unset;
				}
			}
		}
	}
}
