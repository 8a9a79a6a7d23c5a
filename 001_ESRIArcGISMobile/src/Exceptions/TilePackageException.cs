using System;

namespace ESRI.ArcGIS.Mobile.Exceptions
{
  /// <summary>
  /// The exception that is thrown when a <see cref="DataProducts.RasterData.TilePackage"/> is unable to complete
  /// an operation.
  /// </summary>
  [Serializable]
  public class TilePackageException : Exception
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="TilePackageException"/> class with a message.
    /// </summary>
    /// <param name="message">The message that describes the error.</param>
    public TilePackageException(string message) : base(message) { }

    /// <summary>
    /// Initializes a new instance of the <see cref="TilePackageException"/> class with a message and
    /// sets the inner exception.
    /// </summary>
    /// <param name="message">The message that describes the error.</param>
    /// <param name="inner">The inner exception.</param>
    public TilePackageException(string message, Exception inner) : base(message, inner) { }
  }
}
