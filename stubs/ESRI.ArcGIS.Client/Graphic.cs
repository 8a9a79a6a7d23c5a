// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client): the graphic, a geometry with a symbol
// and attributes that a graphics layer draws. Plain: it holds its values and raises its events.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using ESRI.ArcGIS.Client.Symbols;

namespace ESRI.ArcGIS.Client
{
    public class Graphic : DependencyObject, INotifyPropertyChanged
    {
        private Geometry.Geometry _geometry;
        private Symbol _symbol;
        private bool _selected;

        public Graphic()
        {
            Attributes = new Dictionary<string, object>();
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public event MouseButtonEventHandler MouseLeftButtonDown;
        public event MouseButtonEventHandler MouseLeftButtonUp;
        public event MouseButtonEventHandler MouseRightButtonDown;
        public event MouseButtonEventHandler MouseRightButtonUp;
        public event MouseEventHandler MouseEnter;
        public event MouseEventHandler MouseLeave;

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

        public FrameworkElement MapTip { get; set; }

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
