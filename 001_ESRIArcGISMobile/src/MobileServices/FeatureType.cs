using System;
using System.Xml.Serialization;

using System.Drawing;
using System.Diagnostics.CodeAnalysis;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Represents a feature type of a feature layer.
	/// </summary>
	public class FeatureType : IDisposable
	{
		private string m_name;
		private Bitmap m_swatch;
		private int m_ordinal;
		private FeatureLayer m_featureLayer;
		private bool m_disposed;


		/// <summary>
		/// Initializes a new instance of <see cref="FeatureType"/>
		/// </summary>
		/// <param name="name">Feature type name.</param>
		/// <param name="swatch">Instance of <see cref="System.Drawing.Bitmap"/> class, representing the feature type's image.</param>
		/// <param name="ordinal">Ordinary number of the feature type.</param>
		/// <param name="featureLayer">Feature layer.</param>
		public FeatureType(string name, Bitmap swatch, int ordinal, FeatureLayer featureLayer)
		{
			// Name and feature layer are required. The swatch may be null, and the ordinal is not
			// checked.
			if (name == null)
				throw new ArgumentNullException("name");
			if (featureLayer == null)
				throw new ArgumentNullException("featureLayer");

			m_name = name;
			// The bitmap is held, not copied, and Dispose disposes it. Callers must not dispose it
			// themselves or use it after this type is disposed.
			m_swatch = swatch;
			m_ordinal = ordinal;
			m_featureLayer = featureLayer;
		}

		/// <summary>
		/// Gets feature type name.
		/// </summary>
		public string Name
		{
			get { return m_name; }
		}

		/// <summary>
		/// Gets a <see cref="System.Drawing.Bitmap"/> instance representing the feature type's image.
		/// </summary>
		public Bitmap Swatch
		{
			get { return m_swatch; }
		}

		/// <summary>
		/// Gets the ordinal number of the feature type.
		/// </summary>
		public int Ordinal
		{
			get { return m_ordinal; }
		}

		/// <summary>
		/// Gets the parent feature layer.
		/// </summary>
		public FeatureLayer FeatureLayer
		{
			get { return m_featureLayer; }
		}

		/// <summary>
		/// Intializes a new feature with data for this feature type.
		/// </summary>
		/// <param name="fldr">An instance of <see cref="ESRI.ArcGIS.Mobile.MobileServices.FeatureDataRow"/> that will be intialized with default values for this feature type.</param>
		/// <remarks>
		/// This method sets the new feature type to be default values for all the attribute fields.
		/// </remarks>
		public virtual void InitializeRow(FeatureDataRow fldr)
		{
			// fldr must not be null. Overrides can add type-specific defaults after this reset.
			fldr.ResetDefaultValues();
		}

		/// <summary>
		/// Returns a string representation of the feature type.
		/// </summary>
		/// <returns>
		/// A string representation of the feature type.
		/// </returns>
		public override string ToString()
		{
			// Never null, because the constructor rejects a null name.
			return Name;
		}


		#region IDisposable Members

		/// <overloads>Releases resources allocated by current instance.</overloads>
		/// <summary>
		/// Releases resources allocated by current instance.  Call this method if you explicitly create instance
		/// of this class.
		/// </summary>
		/// <remarks>
		/// Disposes internal instance of Bitmap class.
		/// </remarks>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Destructor releases allocated resources.
		/// </summary>
		~FeatureType()
		{
			// On the finalizer path the bitmap is not touched; the object is only marked disposed.
			Dispose(false);
		}

		/// <summary>
		/// Releases the resources used by this instance.
		/// </summary>
		/// <param name="disposing">
		/// <see langword="true"/> to release both managed and unmanaged resources,
		/// <see langword="false"/> to release only unmanaged resources.
		/// </param>
		[SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods", MessageId = "0")]
		protected virtual void Dispose(bool disposing)
		{
			// Repeated calls do nothing. The flag is set in finally, so a Dispose that throws is
			// not retried.
			if (m_disposed)
				return;

			try
			{
				if (disposing)
				{
					if (m_swatch != null)
						m_swatch.Dispose();
				}
			}
			finally
			{
				m_disposed = true;
			}
		}

		#endregion

	}

	/// <summary>
	/// Represents a ClassBreak feature type of a feature layer.
	/// </summary>
	public class ClassBreakFeatureType : FeatureType
	{
		private double m_minValue;
		private double m_maxValue;

		/// <summary>
		/// Initializes a new instance of <see cref="ClassBreakFeatureType"/>
		/// </summary>
		/// <param name="name">Feature type name.</param>
		/// <param name="swatch">Instance of <see cref="System.Drawing.Bitmap"/> class, representing the feature type's image.</param>
		/// <param name="ordinal">Ordinary number of the feature type.</param>
		/// <param name="featureLayer">Feature layer.</param>
		/// <param name="minValue">Min Value of the ClassBreak Renderer. </param>
		/// <param name="maxValue">Max Value of the ClassBreak Renderer.</param>
		public ClassBreakFeatureType(string name, Bitmap swatch, int ordinal, FeatureLayer featureLayer, double minValue, double maxValue)
			: base(name, swatch, ordinal, featureLayer)
		{
			// The bounds are stored as given; minValue is not checked against maxValue.
			m_minValue = minValue;
			m_maxValue = maxValue;
		}

		/// <summary>
		/// Gets the Out of Box ClassBreaks Renderer Min Value.
		/// </summary>
		public double MinValue
		{
			get { return m_minValue; }
		}

		/// <summary>
		/// Gets the Out of Box ClassBreaks Renderer Max Value.
		/// </summary>
		public double MaxValue
		{
			get { return m_maxValue; }
		}

		/// <summary>
		/// Returns the ClassBreaks Renderer from Renderers.
		/// </summary>
		public ClassBreaksRenderer ClassBreaksRenderer
		{
			get
			{
				// Only the first renderer is consulted; the result is null when that renderer is
				// of another type.
				return this.FeatureLayer.Renderers[0] as ClassBreaksRenderer;
				
			}
		}
	}
}
