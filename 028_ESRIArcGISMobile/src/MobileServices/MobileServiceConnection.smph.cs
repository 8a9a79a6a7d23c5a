using System.ComponentModel;
using ESRI.ArcGIS.Mobile.CatalogServices;
using System.Web.Services.Protocols;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Connection to a mobile service that carries its URL, protocol type and token credential.
  /// </summary>
  public class MobileServiceConnection : MapDocumentConnection
  {
    public MobileServiceConnection() { }
    /// <summary>
    /// The container overload lets the designer track and dispose the connection as a component.
    /// </summary>
    public MobileServiceConnection(IContainer container) { }
    public WebClientProtocolType WebClientProtocolType { set { } }
    /// <summary>
    /// Overrides the base validity check for this connection type.
    /// </summary>
    public override bool IsValid { get;}
    public TokenCredential TokenCredential { set { } }
    /// <summary>
    /// The protocol object can be read, while its type is chosen through the setter above.
    /// </summary>
    public WebClientProtocol WebClientProtocol { get;}
    public string Url { set { } }
    /// <summary>
    /// Protected internal, so only the library and subclasses can abort a call in progress.
    /// </summary>
    protected internal override void Abort() { }
    protected override void Dispose(bool disposing) { }
  }
}
