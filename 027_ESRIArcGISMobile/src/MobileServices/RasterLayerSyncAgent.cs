/*
 * Describes the synchronization of one raster layer: the layer and its map document connection,
 * the scale range, extent and raster quality of the tiles, and a validity check.
 */
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	public class RasterLayerSyncAgent : SyncAgent
	{
		public RasterLayerSyncAgent(MapDocumentConnection connection){}
		public RasterLayerSyncAgent(RasterLayer layer) : base(){}

        public RasterLayerSyncAgent(RasterLayer layer, MapDocumentConnection connection) : base() {  }

		public RasterLayer RasterLayer
		{
			set
			{
				// RasterLayer forwards to Layer, so both setters share one storage path.
				this.Layer = value;
			}
		}

		public MobileCacheLayer Layer
		{
			set {
				;
			}
		}

		public override bool IsValid
		{
			get { return false; }
		}

		public double LowerScale
		{
			set { ; }
		}

		public double UpperScale
		{
			set { ; }
		}

		public Envelope Extent
		{
			set { ; }
		}

		public int RasterQuality
		{
			set { ; }
		}

		protected override void OnStateChanged()
		{
			// Keeps the base reaction to state changes, including whatever raises StateChanged.
			base.OnStateChanged();
		}
	}
}
