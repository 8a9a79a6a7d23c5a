using System;
using System.IO;
using System.Xml.Serialization;
using HM.Galtenix;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The windows' saved placement (kept in the settings as XML) and its restore through user32.
    /// </summary>
    public class WindowPlacementTests
    {
        private static WINDOWPLACEMENT FromXml(string xml)
        {
            // The saved text starts with the UTF-8 byte order mark, as it is stored in the settings.
            using (var reader = new StringReader(xml.TrimStart('\uFEFF')))
            {
                return (WINDOWPLACEMENT)new XmlSerializer(typeof(WINDOWPLACEMENT)).Deserialize(reader);
            }
        }

        [Fact]
        public void A_window_saved_minimized_comes_back_normal_at_its_saved_bounds()
        {
            var window = new IntPtr(4711);
            // A placement as the settings keep it, taken while the window was minimized.
            var saved = WindowPlacement.GetPlacement(new IntPtr(4710))
                .Replace("<flags>0</flags>", "<flags>2</flags>")
                .Replace("<showCmd>1</showCmd>", "<showCmd>2</showCmd>")
                .Replace("<Left>0</Left>", "<Left>10</Left>")
                .Replace("<Bottom>0</Bottom>", "<Bottom>400</Bottom>");

            Assert.True(WindowPlacement.SetPlacement(window, saved));
            var restored = FromXml(WindowPlacement.GetPlacement(window));

            Assert.Equal(1, restored.showCmd);
            Assert.Equal(0, restored.flags);
            Assert.Equal(new RECT(10, 0, 0, 400), restored.normalPosition);
        }

        [Fact]
        public void No_saved_placement_or_an_unreadable_one_is_not_applied()
        {
            var window = new IntPtr(4712);

            Assert.False(WindowPlacement.SetPlacement(window, string.Empty));
            Assert.False(WindowPlacement.SetPlacement(window, "<WINDOWPLACEMENT><showCmd>x</showCmd>"));
            Assert.Equal(1, FromXml(WindowPlacement.GetPlacement(window)).showCmd);
        }
    }
}
