/*
 * An integer point with a radius, plus centerpoint, connection and edge_point fields.
 */
namespace SolriRo {
	internal struct OFFSETPT
	{
		public double radius;
		public SgSimpleIntPoint pt;
		public uint centerpoint;
		public ushort connection;
		public ushort edge_point;
	}
}
