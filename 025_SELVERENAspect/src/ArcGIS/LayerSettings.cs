/*
 * Holds per-layer display and editing options, notifies bound listeners when they change, and
 * stores them in project storage keyed by layer id. Save writes the object as a serialized string,
 * and GetSettings reads it back through Deserialize, so both must use the same
 * SerializationHelpers format.
 */
using System;
using System.ComponentModel;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;

namespace SELVEREN.Aspect.ArcGIS
{
    [Serializable]
    public class LayerSettings : INotifyPropertyChanged
    {
        #region Settings

        /// <summary>
        /// These defaults apply when nothing was saved. Each setter raises PropertyChanged on every
        /// assignment, even when the value is unchanged.
        /// </summary>
        private double _opacity = 1.0;
        public double Opacity { get { return _opacity; } set { _opacity = value; NotifyPropertyChanged("Opacity"); } }

        private bool _labelsVisible = true;
        public bool LabelsVisible { get { return _labelsVisible; } set { _labelsVisible = value; NotifyPropertyChanged("LabelsVisible"); } }

        private bool _featuresVisible = true;
        public bool FeaturesVisible { get { return _featuresVisible; } set { _featuresVisible = value; NotifyPropertyChanged("FeaturesVisible"); } }

        private bool _editEnabled = true;
        public bool EditEnabled { get { return _editEnabled; } set { _editEnabled = value; NotifyPropertyChanged("EditEnabled"); } }

        #endregion

        static LayerSettings Deserialize(string s)
        {
            // Null or empty stored text yields null, so callers of GetSettings must handle a
            // missing result.
            if (String.IsNullOrEmpty(s)) { return null; }
            return SerializationHelpers.Deserialize<LayerSettings>(s);
        }

		#region INotifyPropertyChanged Members

		public event PropertyChangedEventHandler PropertyChanged;

		#endregion

		protected virtual void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null) { PropertyChanged(this, new PropertyChangedEventArgs(propertyName)); }
        }

        public void Save(IProjectStorage storage, string layerId)
        {
            // The lambda ignores its argument and serializes this instance.
            storage.SaveSetting(layerId, this, s => SerializationHelpers.SerializeToString(this));
        }

        public static LayerSettings GetSettings(IProjectStorage storage, string layerId)
        {
            return storage.GetSetting(layerId, Deserialize);
        }
    }
}
