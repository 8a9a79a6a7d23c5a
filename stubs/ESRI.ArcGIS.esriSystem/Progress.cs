// Stand-in for the desktop GIS's progress and cancel objects (host of the geoprocessing tools):
// the host hands a tool a cancel tracker with a step progressor; both record what the tool
// tells them.
namespace ESRI.ArcGIS.esriSystem
{
    public interface IProgressor
    {
        string Message { get; set; }
        void Show();
        void Hide();
    }

    public interface IStepProgressor : IProgressor
    {
        int MinRange { get; set; }
        int MaxRange { get; set; }
        void Step();
    }

    public interface ITrackCancel
    {
        IProgressor Progressor { get; set; }
        bool Continue();
    }

    public class StepProgressorClass : IStepProgressor
    {
        public string Message { get; set; }
        public int MinRange { get; set; }
        public int MaxRange { get; set; }
        public int Position { get; private set; }

        public void Show()
        {
        }

        public void Hide()
        {
        }

        public void Step()
        {
            if (Position < MaxRange)
            {
                Position++;
            }
        }
    }

    /// <summary>
    /// Continue answers false once Cancel has been called.
    /// </summary>
    public class TrackCancelClass : ITrackCancel
    {
        private bool m_cancelled;

        public IProgressor Progressor { get; set; }

        public void Cancel()
        {
            m_cancelled = true;
        }

        public bool Continue()
        {
            return !m_cancelled;
        }
    }
}
