using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// 
    /// </summary>
    public interface IPage
    {
        /// <summary>
        /// 
        /// </summary>
        IPage BackPage { get; set; }

        /// <summary>
        /// 
        /// </summary>
        Form Form { get; }

        /// <summary>
        /// 
        /// </summary>
        void Show();

        /// <summary>
        /// 
        /// </summary>
        void Hide();
    }
}
