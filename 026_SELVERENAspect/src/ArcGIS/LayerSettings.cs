using System;
using System.ComponentModel;
using System.Xml.Serialization;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;

namespace SELVEREN.Aspect.ArcGIS
{
    /// <summary>
    /// A set of settings for a feature layer
    /// </summary>
    [Serializable]
    public class LayerSettings : INotifyPropertyChanged
    {
        /// <summary>
        /// New settings start fully opaque, with labels and features shown and editing allowed.
        /// </summary>
        private double _opacity = 1;
        private bool _labelsVisible = true;
        private bool _featuresVisible = true;
        private bool _editEnabled = true;

        /// <summary>
        /// The opacity of the layer, where 1 is fully opaque
        /// </summary>
        public double Opacity
        {
            get
            {
                return _opacity;
            }
            set
            {
                _opacity = value;
                // Every setter raises PropertyChanged, even when the value is unchanged.
                NotifyPropertyChanged("Opacity");
            }
        }

        /// <summary>
        /// Whether this layer can be editable
        /// </summary>
        public bool EditEnabled
        {
            get
            {
                return _editEnabled;
            }
            set
            {
                _editEnabled = value;
                NotifyPropertyChanged("EditEnabled");
            }
        }

        /// <summary>
        /// Whether this layer's labels are visible
        /// </summary>
        public bool LabelsVisible
        {
            get
            {
                return _labelsVisible;
            }
            set
            {
                _labelsVisible = value;
                NotifyPropertyChanged("LabelsVisible");
            }
        }

        /// <summary>
        /// Whether this layers features are visible
        /// </summary>
        public bool FeaturesVisible
        {
            get
            {
                return _featuresVisible;
            }
            set
            {
                _featuresVisible = value;
                NotifyPropertyChanged("FeaturesVisible");
            }
        }
        
        /// <summary>
        /// A missing or empty stored string gives null, so GetSettings returns null for a layer
        /// that was never saved.
        /// </summary>
        private static LayerSettings Deserialize(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return null;
            }
            return SerializationHelpers.Deserialize<LayerSettings>(s);
        }
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void NotifyPropertyChanged(String propertyName)
        {
            // The null check and the call read the field separately, so an unsubscribe between
            // them on another thread could cause a NullReferenceException.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion

        /// <summary>
        /// Saves this object to be persisted for the given layer
        /// </summary>
        /// <param name="storage">The storage to use</param>
        /// <param name="layerId">The id of the layer to store this for</param>
        public void Save(IProjectStorage storage, string layerId)
        {
            // Stores these settings under the layer id as a serialized string. The lambda
            // serializes this object rather than its settings argument.
            storage.SaveSetting(layerId, this, settings => SerializationHelpers.SerializeToString(this));
        }

        /// <summary>
        /// Gets a LayerSettings for a given layer
        /// </summary>
        /// <param name="storage">The storage to use</param>
        /// <param name="layerId">The id of the layer</param>
        public static LayerSettings GetSettings(IProjectStorage storage, string layerId)
        {
            return storage.GetSetting(layerId, Deserialize);
        }
    }
}
