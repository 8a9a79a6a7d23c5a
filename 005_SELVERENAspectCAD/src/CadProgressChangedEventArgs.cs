/*
 * Carries one progress report: a stage caption, current and maximum values, and whether the work
 * has finished.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;

namespace SELVEREN.Aspect.CAD
{
    public class CadProgressChangedEventArgs : EventArgs
    {
        public int MaximumValue { get; set; }
        public int CurrentValue { get; set; }
        public string Text { get; set; }
        public bool IsComplete { get; set; }
    }
}
