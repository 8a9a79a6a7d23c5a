// Stand-in for the client application framework (the rest of the client library, compiled
// with its skeleton, 023): the forms its pages and dialogs derive from and the action items of
// list pages. Nothing here runs; the host application is not rebuilt.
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
