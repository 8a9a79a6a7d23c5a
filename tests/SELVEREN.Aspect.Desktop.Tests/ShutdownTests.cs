/*
 * Checks, on the shared desktop program, that an open edit of a project's details holds back
 * closing the main window, and that cancelling that edit lets shutdown go ahead.
 */
using System.Linq;
using SELVEREN.Aspect.Desktop.ViewModels;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D9: closing the program asks its pages first; the project list holds it back while an edit
    /// of a project's details is open.
    /// </summary>
    [Collection("Desktop program")]
    public class ShutdownTests
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;

        [Fact]
        public void Closing_is_held_back_while_a_project_edit_is_open_and_goes_on_once_it_is_closed()
        {
            // The list view model comes from a new locator, made through the program's Ui call
            // like every other step here.
            var list = _program.Ui(() => new ViewModelLocator().ProjectList);
            try
            {
                _program.ReloadProjects(list);
                // Single throws if no page command, or more than one, carries this label, so a
                // renamed label fails here first.
                _program.Ui(() => list.PageCommands.Single(command => command.CommandLabel == "Create New Project").Command.Execute(null));

                Assert.NotNull(list.EditingItemInfoViewModel);
                _program.Ui(_program.MainWindow.Close);
                // After Close, ShutdownCanProceed must report false and the main window must still
                // be among the application's windows, which shows the close was refused.
                Assert.False(_program.Ui(ShutdownService.ShutdownCanProceed));
                Assert.Contains(_program.MainWindow, _program.Ui(() => _program.App.Windows.Cast<System.Windows.Window>().ToList()));

                // Cancelling with the open editing view model clears the hold, so the same check
                // now gives true.
                _program.Ui(() => list.CancelItemInfoEditCommand.Execute(list.EditingItemInfoViewModel));
                Assert.True(_program.Ui(ShutdownService.ShutdownCanProceed));
            }
            finally
            {
                // Cleanup runs even when an assertion fails, because the program instance is
                // shared with the collection's other tests.
                _program.Ui(list.Cleanup);
            }
        }
    }
}
