namespace ESRI.ArcGIS.Mobile.CatalogServices
{
  using System;
  using System.ComponentModel;

  /// <summary>
  /// Represents a token credential object that can be useed with the <see cref="CatalogServer"/>
  /// </summary>
  [DesignerCategory("code")]
  public class TokenCredential : Component
  {
    /// <summary>
    /// Initializes an instance of a <see cref="TokenCredential"/>.
    /// </summary>
    public TokenCredential()
      : base()
    { }

    /// <summary>
    ///  Initializes an instance of a <see cref="TokenCredential"/>.
    /// </summary>
    /// <param name="container">An <see cref="IContainer"/> object.</param>
    public TokenCredential(IContainer container)
      : this()
    {
      if (container == null)
      {
        throw new ArgumentNullException("container");
      }

      // The container takes ownership of this component and disposes it along with its other
      // components.
      container.Add(this);
    }
    
    /// <summary>
    /// Initializes a new object with the specified username and password.
    /// </summary>
    /// <param name="userName">The user name to include in the <see cref="TokenCredential"/>.</param>
    /// <param name="password">The password to include in the <see cref="TokenCredential"/>.</param>
    public TokenCredential(string userName, string password)
    {
      // This constructor does not add the credential to any container.
      this.UserName = userName;
      this.Password = password;
    }

    /// <summary>
    /// Gets or sets the username associated with the ArcGIS Server token.
    /// </summary>
    [DefaultValue("")]
    public string UserName { get; set; }

    /// <summary>
    /// Gets or sets the password associated with the ArcGIS Server token.
    /// </summary>
    [DefaultValue("")]
    public string Password { get; set; }
  }
}
