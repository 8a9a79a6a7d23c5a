// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client): the graphic, a geometry with a symbol
// and attributes that a graphics layer draws. Plain: it holds its values and raises its events.
// Not a WPF object, so the geometry tasks can make graphics where WPF does not run.
using System;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Input;
using ESRI.ArcGIS.Client.Symbols;

namespace ESRI.ArcGIS.Client
{
    public class Graphic : INotifyPropertyChanged
    {
        private Geometry.Geometry _geometry;
        private Symbol _symbol;
        private bool _selected;

        public Graphic()
        {
            Attributes = new Dictionary<string, object>();
        }

        // WPF types are kept out of the fields, so the class loads where WPF is missing.
        private Delegate _mouseRightButtonUp;
        private object _mapTip;

        public event PropertyChangedEventHandler PropertyChanged;

        public event MouseButtonEventHandler MouseRightButtonUp
        {
            add { _mouseRightButtonUp = Delegate.Combine(_mouseRightButtonUp, value); }
            remove { _mouseRightButtonUp = Delegate.Remove(_mouseRightButtonUp, value); }
        }

        public IDictionary<string, object> Attributes { get; private set; }

        public Geometry.Geometry Geometry
        {
            get { return _geometry; }
            set { _geometry = value; OnPropertyChanged("Geometry"); }
        }

        public Symbol Symbol
        {
            get { return _symbol; }
            set { _symbol = value; OnPropertyChanged("Symbol"); }
        }

        public bool Selected
        {
            get { return _selected; }
            set { _selected = value; OnPropertyChanged("Selected"); }
        }

        public System.Windows.FrameworkElement MapTip
        {
            get { return (System.Windows.FrameworkElement)_mapTip; }
            set { _mapTip = value; }
        }

        public void Select()
        {
            Selected = true;
        }

        public void UnSelect()
        {
            Selected = false;
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
