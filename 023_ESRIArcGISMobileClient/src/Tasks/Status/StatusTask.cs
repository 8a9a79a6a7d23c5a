/*
 * Declares a Task subclass that overrides Execute and adds a public Dispose method.
 */
namespace ESRI.ArcGIS.Mobile.Client.Tasks.Status
{
    public class StatusTask : Task
    {
        public override void Execute()
        {
        }

        public void Dispose()
        {
        }
    }
}
