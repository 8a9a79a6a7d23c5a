// The client library's page bases that the repository lacks, written from the skeleton's
// files: the forms its pages and dialogs derive from and the action items of list pages.
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Client.Controls;

namespace ESRI.ArcGIS.Mobile.Client
{
    public class Page : Form
    {
        protected virtual void LeftSoftKeyClick(object sender, EventArgs e)
        {
        }

        protected virtual void RightSoftKeyClick(object sender, EventArgs e)
        {
        }
    }

    public class Dialog : Page
    {
    }

    public class MapPage : Page
    {
        public new virtual void Show()
        {
        }

        public new virtual void Hide()
        {
        }
    }

    public class ListViewActionItem : ExtendedListViewItem
    {
    }

    public delegate void ActionItemEventHandler<T>(object sender, T item) where T : ListViewActionItem;

    public class ListViewActionItemPage : Page
    {
        protected internal virtual void DoDefaultAction()
        {
        }

        protected virtual void OnItemActivated(ExtendedListViewItem item)
        {
        }

        protected virtual void OnCreatingActionItems()
        {
        }
    }
}
