using System;
using System.Collections.Generic;
using System.ComponentModel;

using Microsoft.CompactFramework.Design;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Marked desktop compatible so the Compact Framework designer can host this component on the
    /// desktop.
    /// </summary>
    [DesktopCompatible(true)]
    public abstract class GpsConnection : Component
    {
        public SpatialReference SpatialReference
        {
            set {  }
        }

        /// <summary>
        /// Runtime-only state is hidden from the designer and from designer serialization, so none
        /// of these values is written into form code.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public GpsChangeType GpsChangeType
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public GpsFixStatus FixStatus
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Latitude
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Longitude
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Course
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double CourseMagnetic
        {
            set {  }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public DateTime DateTime
        {
            set { ; }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Speed
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public int FixSatelliteCount
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Altitude
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double GeoidHeight
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double PositionDilutionOfPrecision
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double HorizontalDilutionOfPrecision
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double VerticalDilutionOfPrecision
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public IList<Satellite> Satellites
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public virtual bool IsOpen
        {
            set {  }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public string LongitudeToDegreeMinutesSeconds
        {
            get { return null;}
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public string LatitudeToDegreeMinutesSeconds
        {
            get { return null; }
        }

        /// <summary>
        /// The Category and Description attributes only affect how the designer lists this member.
        /// </summary>
        [Category("GpsConnection")]
        [Description("Occurs when a property value changes.")]
        protected void OnPropertyChanged(string propertyName) {}

        [Category("GpsConnection")]
        [Description("Occurs when a property value changes.")]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged
        {
            add {  }
            remove {  }
        }

        /// <summary>
        /// Protected so subclasses can return the reported position values to their initial state.
        /// </summary>
        protected void ResetProperties() {}

        [Category("GpsConnection")]
        [Description("Event raised when new information is obtained from the GPS receiver.")]
        public event EventHandler GpsChanged
        {
            add {  }
            remove {  }
        }

        [Category("GpsConnection")]
        [Description("Event raised when the GpsConnection has closed.")]
        public event EventHandler GpsClosed
        {
            add {  }
            remove {  }
        }

        [Category("GpsConnection")]
        [Description("Event raised when the GpsConnection is closing.")]
        public event EventHandler GpsClosing
        {
            add {  }
            remove {  }
        }

        [Category("GpsConnection")]
        [Description("Event raised when after the GpsConnection has been opened.")]
        public event EventHandler GpsOpened
        {
            add {  }
            remove {  }
        }

        /// <summary>
        /// Unlike the other events, this one carries no Category or Description, so the designer
        /// lists it without a group or help text.
        /// </summary>
        public event EventHandler GpsOpening
        {
            add {  }
            remove {  }
        }

        [Category("GpsConnection")]
        [Description("Event raised when the GpsConnection found an error.")]
        public event EventHandler<GpsErrorEventArgs> GpsError
        {
            add {  }
            remove {  }
        }

        /// <summary>
        /// Public entry point; subclasses customise opening by overriding OnOpen rather than this
        /// method.
        /// </summary>
        public void Open()
        {
            ;
        }

        protected virtual void OnOpen() {}

        /// <summary>
        /// Public entry point; subclasses customise closing by overriding OnClose rather than this
        /// method.
        /// </summary>
        public void Close()
        {
            ;
        }

        protected virtual void OnClose() {}

        protected override void Dispose(bool disposing) {}

        protected void RaiseGpsChanged(EventArgs e) {}

        /// <summary>
        /// The exception passed here is what a GpsError handler would read back from
        /// GpsErrorEventArgs.Exception.
        /// </summary>
        protected void RaiseGpsError(Exception ex) {}
    }
}
