/*
 * Pairs an item with its Envelope extent, so it can be handled as an IBoundable.
 */
namespace ESRI.ArcGIS.Mobile.Geometries
{
    internal class NodeChild<T> : IBoundable
    {
        public NodeChild(Envelope extent, T item)
        {
            Extent = extent;
            Item = item;
        }

        public Envelope Extent { get; private set; }

        public T Item { get; private set; }
    }
}
