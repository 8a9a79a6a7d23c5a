using System.Drawing;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Base class for feature type wrappers.
    /// This is the equivalent of an Objectclass/Subtype combination in some DBMS
    /// engines.
    /// </summary>
    public class FeatureType : System.IDisposable
    {
        /// <summary>
        /// The constructor rejects null, so Name is never null after construction. An empty name is
        /// accepted.
        /// </summary>
        private string m_name = string.Empty;
        /// <summary>
        /// This may be null. The type owns the bitmap and disposes it in Dispose(true).
        /// </summary>
        private System.Drawing.Bitmap m_swatch;
        private int m_ordinal;
        private FeatureSource m_featureSource = null;

        /// <summary>
        /// Creates a new instance of a <see cref="FeatureType"/>.
        /// </summary>
        /// <param name="name">The name of the feature type.</param>
        /// <param name="swatch">An image which represents the type uniquely (useful for feature views).</param>
        /// <param name="ordinal">The ordinal of the type.</param>
        /// <param name="featureSource">The feature source that contains this type.</param>
        /// <exception cref="System.ArgumentNullException">
        /// <paramref name="name"/> or <paramref name="featureSource"/> is <see langword="null"/>.
        /// </exception>
        public FeatureType(string name, System.Drawing.Bitmap swatch, int ordinal, FeatureSource featureSource)
        {
            if (name == null) throw new System.ArgumentNullException("name");
            if (featureSource == null)
                throw new System.ArgumentNullException("featureSource");
            this.m_name = name;
            // The bitmap is kept by reference and disposed with this type. It must not be shared
            // with other types or used after this type is disposed.
            this.m_swatch = swatch;
            this.m_ordinal = ordinal;
            m_featureSource = featureSource;
        }

        /// <summary>
        /// Gets the name of the feature type.
        /// </summary>
        public string Name
        {
            get { return this.m_name; }
        }

        /// <summary>
        /// Gets an image which represents the type uniquely (useful for feature views).
        /// </summary>
        public Bitmap Swatch
        {
            get { return this.m_swatch; }
        }

        /// <summary>
        /// Gets the ordinal of the feature type. This is used for quick mapping of indentifiers
        /// to <see cref="FeatureType"/> instances.
        /// </summary>
        public int Ordinal
        {
            get { return this.m_ordinal; }
        }


        /// <summary>
        /// Gets the feature source that the feature type belongs to.
        /// </summary>
        public FeatureSource FeatureSource
        {
            get { return m_featureSource; }
        }

        /// <summary>
        /// Creates a new <see cref="FeatureDataRow"/> from this feature subtype and
        /// assigns attribute default values to it using the <see cref="FeatureDataRow.ResetDefaultValues"/>
        /// method. This method is virtual to allow override by implementers. There are cases where
        /// derived classes add added information to the data rows that cannot be set by the
        /// <see cref="FeatureDataRow.ResetDefaultValues"/> method (an example is that of additional fields
        /// added to the feature data rows). The default implementation simply calls <see cref="FeatureDataRow.ResetDefaultValues"/>
        /// on the row.
        /// </summary>
        /// <param name="fldr">The row to initialize by using its <see cref="FeatureDataRow.ResetDefaultValues"/> method.</param>
        public virtual void InitializeRow(FeatureDataRow fldr)
        {
            // A null row throws NullReferenceException here, not ArgumentNullException.
            fldr.ResetDefaultValues();
        }

        /// <summary>
        /// Returns a <see cref="System.String"/> containing the name of the featuretype.
        /// </summary>
        /// <returns>A <see cref="System.String"/> containing the name of the type.</returns>
        public override string ToString()
        {
            // Name is never null, so ToString never returns null.
            return Name;
        }

        #region IDisposable Members

        /// <summary>
        /// Performs application defined tasks associated with freeing, 
        /// releasing, or resetting unmanaged resources.
        /// Distributes the call to all dependent internal resources that depend upon it.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // The bitmap has already been released, so the finalizer call is no longer needed.
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Finalizer for the <see cref="FeatureType"/> object
        /// which describes the object lifetime implementation
        /// within the Dispose pattern without explicit finalizers. 
        /// In addition to the functionality of <see cref="Dispose()"/>
        /// this will be invoked by the runtime when implicit
        /// finalization is activated through the class hierachy.
        /// </summary>
        ~FeatureType()
        {
            // The finalizer passes false so the bitmap is not touched, because it may already have
            // been finalized.
            Dispose(false);
        }

        /// <summary>
        /// Flag that is set by <see cref="Dispose()"/> to indicate
        /// if <see cref="Dispose(bool)"/> has been already called.
        /// </summary>
        private bool _disposed = false;

        /// <summary>
        /// This Dispose method is called really just for cleanup
        /// since this does not directly own any unmanaged resources
        /// but owns classes that do own unmanaged resources
        /// in which case the callout still must be invoked.
        /// </summary>
        /// <param name="disposing"><see langword="true"/> if called through <see cref="Dispose()"/>.</param>
        protected virtual void Dispose(bool disposing)
        {
            // This guard makes repeated Dispose calls do nothing.
            if (_disposed)
                return;
            try
            {
                // The bitmap is disposed only on an explicit Dispose, never from the finalizer.
                if (disposing && Swatch != null)
                {
                    Swatch.Dispose();
                }
            }
            finally
            {
                // Set in finally so that a throwing Swatch.Dispose still marks the object disposed
                // and is never attempted twice.
                _disposed = true;
            }
        }

        #endregion
    }
}
