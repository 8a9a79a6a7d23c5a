/*
 * Holds bindable application details: name, version, installed version, serial number and product
 * level. Each setter stores the value and raises PropertyChanged with the property's name. There
 * is no equality check, so assigning the same value still notifies. The constructor fills in
 * placeholder defaults for the serial number and product level.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
  using GalaSoft.MvvmLight;

  public class ApplicationViewModel : ViewModelBase
  {
    private string _installedVersion;
    private string _name;
    private AspectProductLevel _productLevel;
    private string _serialNumber;
    private string _version;

    public ApplicationViewModel(string name, string version)
    {
      // Assigning through the properties raises PropertyChanged even here in the constructor,
      // before any binding can be listening.
      Name = name;
      Version = version;

      //default
      SerialNumber = "Unavailable";
      ProductLevel = AspectProductLevel.Standard;
    }

    public string InstalledVersion
    {
      get { return _installedVersion; }
      set
      {
        _installedVersion = value;
        RaisePropertyChanged("InstalledVersion");
      }
    }

    public string Name
    {
      get { return _name; }
      set
      {
        _name = value;
        RaisePropertyChanged("Name");
      }
    }

    public AspectProductLevel ProductLevel
    {
      get { return _productLevel; }
      set
      {
        _productLevel = value;
        RaisePropertyChanged("ProductLevel");
      }
    }

    public string SerialNumber
    {
      get { return _serialNumber; }
      set
      {
        _serialNumber = value;
        RaisePropertyChanged("SerialNumber");
      }
    }

    public string Version
    {
      get { return _version; }
      set
      {
        _version = value;
        RaisePropertyChanged("Version");
      }
    }
  }
}
