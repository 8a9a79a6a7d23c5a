using System.Collections.ObjectModel;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;
namespace ESRI.ArcGIS.Mobile.MobileServices {
	/// <summary>
	/// Provides access to renderers that can have as many classifications as there are class breaks.
	/// </summary>
	public class ClassBreaksRenderer : FeatureRenderer {
		private int m_fieldIndex;
		private double m_intialBreak;
        private ReadOnlyCollection<double> m_breaks;

		/// <summary>
		/// Initializes a new instance of the ClassBreaksRenderer class.
		/// </summary>
		/// <param name="layer">Class this renderer is attached to.</param>
		/// <param name="rendererHandle">Native rendrer.</param>
		/// <param name="minScale">Minimum scale.</param>
		/// <param name="maxScale">Maximum scale.</param>
		internal ClassBreaksRenderer(FeatureLayer layer, RendererHandle rendererHandle, double minScale, double maxScale) : base(layer, minScale, maxScale) {
			int breakCount = NativeMethods.ClassBreaksRenderer_GetBreakCount(rendererHandle);
			
			// The native query fills a caller-sized buffer, so the array must hold exactly the
			// count reported just before.
			double[] breaks = new double[breakCount];
			NativeMethods.ClassBreaksRenderer_QueryBreaks(rendererHandle, breaks);
            // The array is wrapped and not kept anywhere else, so the breaks cannot change after
            // construction.
            m_breaks = new ReadOnlyCollection<double>(breaks);

			// The value must be assigned before it is passed by ref, even though the native call
			// overwrites it.
			double minBreak = 0.0;
			NativeMethods.ClassBreaksRenderer_GetMinBreak(rendererHandle, ref minBreak);
			this.MinBreak = minBreak;

			this.FieldIndex = NativeMethods.ClassBreaksRenderer_GetFieldIndex(rendererHandle);
		}

		/// <summary>
		/// Gets a value representing the initial break.
		/// </summary>
		public double MinBreak
		{
			get { return this.m_intialBreak; }
			protected set { this.m_intialBreak = value; }
		}


        /// <summary>
        /// Gets a collection containing the class breaks for this renderer.
        /// </summary>
        public System.Collections.Generic.IList<double> Breaks
        {
            // Callers see an IList, but Add, Remove or setting an index throw
            // NotSupportedException because the list is read-only.
            get { return this.m_breaks; }
        }
		/// <summary>
		/// Gets the field index.
		/// </summary>
		public int FieldIndex
		{
			get { return this.m_fieldIndex; }
			protected set { this.m_fieldIndex = value; }
		}
	}
}
