/*
 * Declares the application object with a static Current accessor, the loaded Project, the current
 * form, the settings, and the extension and task collections, plus project initialization and
 * property-change events. ApplicationSettings holds an OpenGpsOnStartup setting, XML read and
 * write methods and a PropertyChanged event. ApplicationExtension is the abstract base for
 * application-level extensions.
 */
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Xml;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.Client		
{
	public class MobileApplication
	{
		public MobileApplication()
		{
		}

		public Project Project
		{
			get
			{
				return null;
			}
		}

		/// <summary>
		/// Static, so it is read without an instance; the getter returns null, so dereferencing
		/// code must check it first.
		/// </summary>
		public static MobileApplication Current
		{
			get
			{
				return null;
			}
		}

		public Form CurrentForm
		{
			get
			{
				return null;
			}
			// The setter is internal, so only code in this assembly can change the current form.
			internal set
			{
			}
		}

		public bool InvokeRequired
		{
			get
			{
				return false;
			}
		}

		public ApplicationSettings Settings
		{
			get
			{
				return null;
			}
			// Private setter, so outside code reads Settings but cannot replace the object.
			private set
			{
			}
		}

		public ExtensionCollection<ApplicationExtension> ApplicationExtensions
		{
			get
			{
				return null;
			}
		}

		public ExtensionCollection<ProjectExtension> GlobalProjectExtensions
		{
			get
			{
				return null;
			}
		}

		public ExtensionCollection<Task> GlobalTasks
		{
			get
			{
				return null;
			}
		}

		/// <summary>
		/// Typed as the IGpsConnectionManager interface rather than the GpsConnectionManager class,
		/// so any implementation can be assigned.
		/// </summary>
		public IGpsConnectionManager GpsConnectionManager
		{
			set
			{
			}
		}

		/// <summary>
		/// Custom add and remove accessors; ProjectInitializing and ProjectInitialized are declared
		/// as a pair around project setup.
		/// </summary>
		public event EventHandler ProjectInitializing
		{
			add
			{
			}
			remove
			{
			}
		}

		public event EventHandler ProjectInitialized
		{
			add
			{
			}
			remove
			{
			}
		}

		protected void OnPropertyChanged(string propertyName)
		{
		}

		/// <summary>
		/// Occurs when a property value changes.
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged
		{
			add
			{
			}
			remove
			{
			}
		}

		/// <summary>
		/// Takes an IPage, the same type GpsConnectionManager returns for its status and settings
		/// pages.
		/// </summary>
		public void Transition(IPage page)
		{
		}
	}

	/// <summary>
	/// ApplicationSettings
	/// </summary>
	public class ApplicationSettings
	{
		public bool OpenGpsOnStartup
		{
			set
			{
			}
		}

		protected void OnPropertyChanged(string propertyName)
		{
		}

		/// <summary>
		/// Occurs when a property value changes.
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Protected and separate from the public WriteXml, so subclasses can call it directly.
		/// </summary>
		protected void PrivateWriteXml(XmlWriter writer)
		{
		}

		public void ReadXml(XmlReader reader)
		{
		}

		public void WriteXml(XmlWriter writer)
		{
		}

	}

    /// <summary>
    /// Abstract with a public constructor, so only derived classes are created, and their
    /// constructors chain to this one.
    /// </summary>
    public abstract class ApplicationExtension : Extension
    {
        public ApplicationExtension()
        {
        }
    }
}
