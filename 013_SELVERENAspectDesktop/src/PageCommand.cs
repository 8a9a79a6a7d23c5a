/*
 * Groups a command, its parameter, and the label, description and image shown for it, as plain
 * settable properties with no logic.
 */
using System;
using System.Windows.Input;
using System.Windows.Media;

namespace SELVEREN.Aspect.Desktop
{
    public class PageCommand
    {
        public ICommand Command { get; set; }
        public object CommandParameter { get; set; }
        public String CommandLabel { get; set; }
        public String CommandDescription { get; set; }
        public ImageSource CommandImage { get; set; }
    }
}
