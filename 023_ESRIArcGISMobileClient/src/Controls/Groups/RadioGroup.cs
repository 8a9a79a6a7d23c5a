/*
 * Declares a Group built from a group name and a sequence of option strings; the checked option is
 * set by its string through CheckedItem.
 */
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    public class RadioGroup : Group
    {
        public RadioGroup(string groupName, IEnumerable<string> options)
        {
        }

        public string CheckedItem
        {
            set
            {
            }
        }
    }
}
