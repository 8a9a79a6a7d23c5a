using System;
using System.Globalization;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    /// <summary>
    /// A location given by X and Y in the units of the map's spatial reference. A coordinate whose
    /// X or Y is NaN is empty.
    /// </summary>
    [Serializable]
    public class Coordinate : IComparable<Coordinate>, IComparable
    {
        private double _x = double.NaN;
        private double _y = double.NaN;

        /// <summary>
        /// Creates an empty coordinate.
        /// </summary>
        public Coordinate()
        {
        }

        public Coordinate(double x, double y)
        {
            _x = x;
            _y = y;
        }

        public Coordinate(Coordinate coordinate)
        {
            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }
            _x = coordinate._x;
            _y = coordinate._y;
        }

        public double X
        {
            get { return _x; }
            set { _x = value; }
        }

        public double Y
        {
            get { return _y; }
            set { _y = value; }
        }

        public bool IsEmpty
        {
            get { return double.IsNaN(_x) || double.IsNaN(_y); }
        }

        public void SetEmpty()
        {
            _x = double.NaN;
            _y = double.NaN;
        }

        /// <summary>
        /// Copies the location of another coordinate into this one.
        /// </summary>
        public void Assign(Coordinate coordinate)
        {
            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }
            _x = coordinate._x;
            _y = coordinate._y;
        }

        public void Assign(double x, double y)
        {
            _x = x;
            _y = y;
        }

        public Coordinate Clone()
        {
            return new Coordinate(_x, _y);
        }

        /// <summary>
        /// True when both coordinates have the same X and Y (two empty coordinates are equivalent).
        /// </summary>
        public bool EquivalentTo(Coordinate other)
        {
            if (other == null)
            {
                return false;
            }
            if (IsEmpty || other.IsEmpty)
            {
                return IsEmpty && other.IsEmpty;
            }
            return _x == other._x && _y == other._y;
        }

        public double SquareDistance(Coordinate other)
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            double dx = _x - other._x;
            double dy = _y - other._y;
            return dx * dx + dy * dy;
        }

        /// <summary>
        /// Moves the coordinate by the distance along the bearing, in degrees clockwise from north
        /// (0 moves it up, 90 to the right), in the coordinate's own units.
        /// </summary>
        public void Offset(double distance, double bearing)
        {
            double radians = bearing * Math.PI / 180;
            _x += distance * Math.Sin(radians);
            _y += distance * Math.Cos(radians);
        }

        public double Distance(Coordinate other)
        {
            return Math.Sqrt(SquareDistance(other));
        }

        /// <summary>
        /// Orders by X, then by Y.
        /// </summary>
        public int CompareTo(Coordinate other)
        {
            if (other == null)
            {
                return 1;
            }
            int result = _x.CompareTo(other._x);
            return result != 0 ? result : _y.CompareTo(other._y);
        }

        int IComparable.CompareTo(object obj)
        {
            return CompareTo(obj as Coordinate);
        }

        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}, {1}", _x, _y);
        }
    }
}
