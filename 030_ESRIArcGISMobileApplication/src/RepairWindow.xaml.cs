namespace ESRI.ArcGIS.Mobile.Application
{
  using ESRI.ArcGIS.Mobile.Client;
  using ESRI.ArcGIS.Mobile.ClientManager.Model;
  using ESRI.ArcGIS.Mobile.ClientManager.Model.MapDataSources;
  using System.Windows;
  using System.Windows.Forms;


  /// <summary>
  /// Interaction logic for RepairWindow.xaml
  /// </summary>
  public partial class RepairWindow : Window
  {
    /// <summary>
    /// The project document to be repaired
    /// </summary>
    public static readonly DependencyProperty ProjectDocumentProperty =
        DependencyProperty.Register("ProjectDocument", typeof(ProjectDocument), typeof(RepairWindow));

    /// <summary>
    /// The map data source to be repaired
    /// </summary>
    public static readonly DependencyProperty SelectedMapDataSourceProperty =
        DependencyProperty.Register("SelectedMapDataSource", typeof(MapDataSource), typeof(RepairWindow), new UIPropertyMetadata(null));


    /// <summary>
    /// Initializes a new instance of the RepairWindow class
    /// </summary>
    public RepairWindow()
    {
      this.InitializeComponent();
    }

    /// <summary>
    /// Gets or sets the project document to be repaired
    /// </summary>
    public ProjectDocument ProjectDocument
    {
      get { return (ProjectDocument)GetValue(ProjectDocumentProperty); }
      set { SetValue(ProjectDocumentProperty, value); }
    }

    /// <summary>
    /// Gets or sets the selected map data source
    /// </summary>
    public MapDataSource SelectedMapDataSource
    {
      get { return (MapDataSource)GetValue(SelectedMapDataSourceProperty); }
      set { this.SetValue(SelectedMapDataSourceProperty, value); }
    }    


    private ESRI.ArcGIS.Mobile.Client.RelayCommand m_openCommand;


    /// <summary>
    /// Gets the command to open the folder for the selected map data source
    /// </summary>
    public ESRI.ArcGIS.Mobile.Client.RelayCommand OpenCommmand
    {
      get
      {
        // The command is created on first access and reused, so bindings always receive the same
        // instance.
        if (m_openCommand == null)
        {
          m_openCommand = new ESRI.ArcGIS.Mobile.Client.RelayCommand(
            (param) => OpenCommandExecute(param));
        }
        return m_openCommand;
      }
    }

    private void OpenCommandExecute(object commandParameter)
    {
      MapDataSource mapDataSource = commandParameter as MapDataSource;
      // The command parameter is expected to be a MapDataSource. Any other value, including null,
      // makes the command do nothing.
      if (mapDataSource == null)
        return;
      FolderBrowserDialog dialog = new FolderBrowserDialog();
      // Only existing folders can be picked, since a new, empty folder could not hold the missing
      // data.
      dialog.ShowNewFolderButton = false;

      var dialogResult = dialog.ShowDialog();
      if (dialogResult == global::System.Windows.Forms.DialogResult.OK)
      {
        // The chosen folder path replaces the data source's resource path as it stands, with no
        // check that the folder holds the expected data. Cancelling the dialog leaves the old path
        // unchanged.
        mapDataSource.ResourcePath = dialog.SelectedPath;
      }
    }

    private void okButton_Click(object sender, RoutedEventArgs e)
    {
      // Closing only dismisses the window. Path changes were already written to the data sources
      // when each folder was chosen.
      this.Close();
    }
  }
}
