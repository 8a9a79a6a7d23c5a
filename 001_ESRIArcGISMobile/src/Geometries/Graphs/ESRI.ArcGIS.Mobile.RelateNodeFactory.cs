/*
 * Node factory that builds each new node as a RelateNode holding its own fresh EdgeEndBundleStar.
 */
namespace ESRI.ArcGIS.Mobile.Geometries.Graphs {
	internal class RelateNodeFactory : NodeFactory {
		public override Node NewNode(Coordinate coordinate) {
			return new RelateNode(coordinate, new EdgeEndBundleStar());
		}
	}	
}
