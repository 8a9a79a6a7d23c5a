using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Geometries
{
  /// <summary>
  /// Represents a simple object that can be used as the node of a spatial tree
  /// </summary>
  internal class TreeNode : IBoundable
  {
    /// <summary>
    /// Children may be added after Extent is first read, but the cached extent is not refreshed.
    /// </summary>
    private List<IBoundable> _children = new List<IBoundable>();
    private Envelope _extent;

    /// <summary>
    /// Starts from a new Envelope and unions every child extent, so a node without children gives
    /// that initial envelope.
    /// </summary>
    private Envelope ComputeExtent()
    {
      Envelope extent = new Envelope();
      foreach (IBoundable child in _children)
      {
        extent.Union(child.Extent);
      }
      return extent;
    }

    /// <summary>
    /// Adds a child to this tree node.
    /// </summary>
    /// <param name="child">The child.</param>
    public void AddChild(IBoundable child)
    {
      _children.Add(child);
    }

    /// <summary>
    /// Gets the children.
    /// </summary>
    /// <value>The children.</value>
    public ICollection<IBoundable> Children
    {
      get
      {
        return _children;
      }
    }
    #region IBoundable Members

    /// <summary>
    /// Gets the extent bounding box.
    /// </summary>
    /// <value>The extent.</value>
    public Envelope Extent
    {
      get
      {
        // Computed lazily on first read and then cached.
        if (_extent == null)
        {
          _extent = ComputeExtent();
        }
        return _extent;
      }
    }

#endregion
  }
}
