using System;
using ESRI.ArcGIS.Mobile.Geometries.Graphs;

namespace ESRI.ArcGIS.Mobile.Geometries
{
	/// <summary>
	/// Represents the geometric relationship between two geometries.
	/// </summary>
	public sealed class GeometricRelationship
	{
		#region Constants

		/// <summary>
		/// The geometry interior index
		/// </summary>
		private const Int32 Interior = 0;

		/// <summary>
		/// The geometry boundary index
		/// </summary>
		private const Int32 Boundary = 1;

		/// <summary>
		/// The geometry exterior index 
		/// </summary>
		private const Int32 Exterior = 2;
		#endregion

		#region Fields

		/// <summary>
		/// The geometric relationship matrix
		/// </summary>
		private GeometryDimension[,] m_matrix;

		/// <summary>
		/// The dimension of the first geometry object on a relationship.
		/// </summary>
		private GeometryDimension m_dimensionGeometryA;

		/// <summary>
		/// The dimension of the second geometry object on a relationship.
		/// </summary>
		private GeometryDimension m_dimensionGeometryB;

		#endregion

		#region Constructors

		/// <summary>
		/// Internal constructor
		/// </summary>
		/// <param name="dimensionA">
		/// Inidicates geometry dimension of the first geometry object
		/// </param>
		/// <param name="dimensionB">
		/// Inidicates geometry dimension of the second geometry object
		/// </param>
		internal GeometricRelationship(GeometryDimension dimensionA, GeometryDimension dimensionB)
		{
			// A 3x3 matrix indexed by interior, boundary and exterior of A (rows) and B (columns).
			m_matrix = new GeometryDimension[3,3];
			SetAll(GeometryDimension.False);

			m_dimensionGeometryA = dimensionA;
			m_dimensionGeometryB = dimensionB;

			// By default Exterior components are always Area
			this[TopologyLocation.Exterior, TopologyLocation.Exterior] = GeometryDimension.Area;
		}

		/// <summary>
		/// Copy constructor
		/// </summary>
		/// <param name="other">
		/// </param>
		/// <remarks>
		/// <para>This is a copy constructor for GeometricRelationship</para>
		/// </remarks>
		internal GeometricRelationship(GeometricRelationship other)
			: this(other.DimensionA, other.DimensionB)
		{
			// The chained constructor has already set all cells, so each one is overwritten here.
			m_matrix[0, 0] = other.Matrix[0, 0];
			m_matrix[0, 1] = other.Matrix[0, 1];
			m_matrix[0, 2] = other.Matrix[0, 2];
			m_matrix[1, 0] = other.Matrix[1, 0];
			m_matrix[1, 1] = other.Matrix[1, 1];
			m_matrix[1, 2] = other.Matrix[1, 2];
			m_matrix[2, 0] = other.Matrix[2, 0];
			m_matrix[2, 1] = other.Matrix[2, 1];
			m_matrix[2, 2] = other.Matrix[2, 2];
		}
		#endregion

		#region Properties

		/// <summary>
		/// Gets the geometric relationship matrix.
		/// </summary>
		public GeometryDimension[,] Matrix
		{
			get { return m_matrix; }
		}

		/// <summary>
		/// Gets or sets the geometry dimension at the specified row and column position.
		/// </summary>
		public GeometryDimension this[Int32 row, Int32 column]
		{
			get { return m_matrix[row, column]; }
			set { m_matrix[row, column] = value; }
		}

		/// <summary>
		/// Gets or sets the geometry dimension at the specified row and column position.
		/// </summary>
		public GeometryDimension this[TopologyLocation row, TopologyLocation column]
		{
			// Relies on the TopologyLocation values 0 to 2 matching Interior, Boundary and
			// Exterior here.
			get { return m_matrix[(int)row, (int)column]; }
			set { m_matrix[(int)row, (int)column] = value; }
		}

		/// <summary>
		/// Gets the dimension of the first geometry object on a relationship.
		/// </summary>
		internal GeometryDimension DimensionA
		{
			get { return m_dimensionGeometryA; }
		}

		/// <summary>
		/// Gets the dimension of the second geometry object on a relationship.
		/// </summary>
		internal GeometryDimension DimensionB
		{
			get { return m_dimensionGeometryB; }
		}
		#endregion

		#region Static methods

		/// <summary>
		/// Converts bits in the symbol into its corresponding dimension value
		/// </summary>
		/// <param name="dimensionSymbol">
		/// </param>
		/// <returns>
		/// </returns>
		internal static GeometryDimension ToDimensionValue(Char dimensionSymbol)
		{
			switch (Char.ToUpper(dimensionSymbol))
			{
				case 'F':
					return GeometryDimension.False;
				case 'T':
					return GeometryDimension.True;
				case '*':
					return GeometryDimension.Any;
				case '0':
					return GeometryDimension.Point;
				case '1':
					return GeometryDimension.Line;
				case '2':
					return GeometryDimension.Area;
				default:
					// Accepted symbols are F, T, *, 0, 1 and 2, in either case.
					throw new ArgumentException(Properties.Resources.ArgumentException_InvalidGeometricRelationshipSymbol, "dimensionSymbol");
			}
		}
		#endregion

		#region Methods

		/// <summary>
		/// Creates and returns a full copy of this GeometricRelationship  object.
		/// </summary>
		/// <returns>
		/// A clone of this instance.
		/// </returns>
		public GeometricRelationship Clone()
		{
			return new GeometricRelationship(this);
		}

		/// <summary>
		/// Sets the minimum dimension of the intersection
		/// </summary>
		/// <param name="row">
		/// Indicates row position at which to set the intersection.
		/// </param>
		/// <param name="column">
		/// Indicates column position at which to set the intersection.
		/// </param>
		/// <param name="minimumDimensionValue">
		/// </param>
		internal void SetAtLeast(Int32 row, Int32 column, GeometryDimension minimumDimensionValue)
		{
			// sets the entry to minimumDimension. if the current value is greater
			// than the input value it is left unchanged
			if (m_matrix[row, column] < minimumDimensionValue)
			{
				m_matrix[row, column] = minimumDimensionValue;
			}
		}

		/// <summary>
		/// Sets the value for all entries
		/// </summary>
		/// <param name="minimumDimensionSymbols">
		/// Indicates a 9-character length string that is
		/// used to set the values in the geometric relationship matrix
		/// </param>
		internal void SetAtLeast(String minimumDimensionSymbols)
		{
			// Reads the 9 symbols row by row: index i goes to row i/3 and column i%3. A shorter
			// string throws IndexOutOfRangeException.
			for (Int32 i = 0; i < 9; i++)
			{
				Int32 row = i / 3;
				Int32 column = i % 3;
				this.SetAtLeast(row, column, ToDimensionValue(minimumDimensionSymbols[i]));
			}
		}

		/// <summary>
		/// Sets the geometry dimension value to the specified row and column location
		/// if the value is valid.
		/// </summary>
		/// <param name="row">
		/// Indicates row position at which to set the intersection.
		/// </param>
		/// <param name="column">
		/// Indicates column position at which to set the intersection.
		/// </param>
		/// <param name="minimumDimensionValue">
		/// </param>
		internal void SetAtLeastIfValid(TopologyLocation row, TopologyLocation column, GeometryDimension minimumDimensionValue)
		{
			// A negative location, such as a Null one, leaves the matrix unchanged.
			if ((row >= 0) && (column >= 0))
			{
				SetAtLeast((int)row, (int)column, minimumDimensionValue);
			}
		}

		/// <summary>
		/// Sets the value for all entries
		/// </summary>
		/// <param name="dimensionValue">
		/// </param>
		internal void SetAll(GeometryDimension dimensionValue)
		{
			for (int ai = 0; ai < 3; ai++)
			{
				for (int bi = 0; bi < 3; bi++)
				{
					m_matrix[ai, bi] = dimensionValue;
				}
			}
		}
		#endregion

		#region Geometric relationship methods

        /// <summary>
        /// Returns <c>true</c> if the north-west, north-east, south-west and the south-east
        /// relationship coefficients are all false; <c>false</c> otherwise.
        /// </summary>
        /// <returns></returns>
        public bool IsDisjoint()
		{
			// The four cells are interior and boundary of each geometry against the other;
			// exterior cells are not looked at.
			return (m_matrix[0, 0] == GeometryDimension.False
				&& m_matrix[0, 1] == GeometryDimension.False
				&& m_matrix[1, 0] == GeometryDimension.False
				&& m_matrix[1, 1] == GeometryDimension.False);
		}

		/// <summary>
		/// Returns <c>true</c> if any the north-west, north-east, south-west and the south-east
		/// relationship coefficients is true; <c>false</c> otherwise.
		/// </summary>
		/// <returns></returns>
		public Boolean Intersects()
		{
			return !IsDisjoint();
		}

		/// <summary>
		/// Returns <c>true</c> if the interiors do not intersect but the geometries do; <c>false</c> otherwise.
		/// </summary>
		/// <returns></returns>
		public Boolean Touches()
		{
			// Two points have no boundary, so they never touch.
			if (m_dimensionGeometryA == GeometryDimension.Point && m_dimensionGeometryB == GeometryDimension.Point)
			{
				return false;
			}
			return m_matrix[0, 0] == GeometryDimension.False
				&& (Matches(m_matrix[0, 1], GeometryDimension.True)
				|| Matches(m_matrix[1, 0], GeometryDimension.True)
				|| Matches(m_matrix[1, 1], GeometryDimension.True));
		}
		
		/// <summary>
		/// Returns <c>true</c> if the geometries cross; <c>false</c> otherwise.
		/// </summary>
		/// <returns></returns>
		public Boolean Crosses()
		{
			if ((m_dimensionGeometryA == GeometryDimension.Point && m_dimensionGeometryB == GeometryDimension.Line) ||
				(m_dimensionGeometryA == GeometryDimension.Point && m_dimensionGeometryB == GeometryDimension.Area) ||
				(m_dimensionGeometryA == GeometryDimension.Line && m_dimensionGeometryB == GeometryDimension.Area))
			{
				// A lower-dimension A crosses B when their interiors meet and part of A's interior
				// lies outside B.
				return ((Matches(m_matrix[0, 0], GeometryDimension.True))
					&& (Matches(m_matrix[0, 2], GeometryDimension.True)));
			}

			if ((m_dimensionGeometryA == GeometryDimension.Line && m_dimensionGeometryB == GeometryDimension.Point) ||
				(m_dimensionGeometryA == GeometryDimension.Area && m_dimensionGeometryB == GeometryDimension.Point) ||
				(m_dimensionGeometryA == GeometryDimension.Area && m_dimensionGeometryB == GeometryDimension.Line))
			{
				return ((Matches(m_matrix[0, 0], GeometryDimension.True))
					&& (Matches(m_matrix[2, 0], GeometryDimension.True)));
			}
			
			if (m_dimensionGeometryA == GeometryDimension.Line && m_dimensionGeometryB == GeometryDimension.Line)
			{
				// Two lines cross only when their interiors meet in points, not along a shared
				// segment.
				return (m_matrix[0, 0] == GeometryDimension.Point);
			}

			//For any other combination
			return false;
		}

		/// <summary>
		/// Returns <c>true</c> if the first geometry is within the second; <c>false</c> otherwise.
		/// </summary>
		/// <returns></returns>
		public Boolean IsWithin()
		{
			return ((Matches(m_matrix[0, 0], GeometryDimension.True))
				&& (m_matrix[0, 2] == GeometryDimension.False)
				&& (m_matrix[1, 2] == GeometryDimension.False));
		}

		/// <summary>
		/// Returns <c>true</c> if the first geometry contains the second; <c>false</c> otherwise.
		/// </summary>
		/// <returns></returns>
		public Boolean Contains()
		{
			return ((Matches(m_matrix[0, 0], GeometryDimension.True))
				&& (m_matrix[2, 0] == GeometryDimension.False)
				&& (m_matrix[2, 1] == GeometryDimension.False));
		}

		/// <summary>
		/// Returns <c>true</c> if the geometries are topologically equal; <c>false</c> otherwise.
		/// </summary>
		/// <returns></returns>
		public Boolean Equals()
		{
			if (m_dimensionGeometryA != m_dimensionGeometryB)
			{
				return false;
			}

			return ((Matches(m_matrix[0, 0], GeometryDimension.True))
				&& (m_matrix[2, 0] == GeometryDimension.False)
				&& (m_matrix[0, 2] == GeometryDimension.False)
				&& (m_matrix[2, 1] == GeometryDimension.False)
				&& (m_matrix[1, 2] == GeometryDimension.False));
		}

		/// <summary>
		/// Returns <c>true</c> if the geometries overlap; <c>false</c> otherwise.
		/// </summary>
		/// <returns></returns>
		public Boolean Overlaps()
		{
			if ((m_dimensionGeometryA == GeometryDimension.Point && m_dimensionGeometryB == GeometryDimension.Point) ||
				(m_dimensionGeometryA == GeometryDimension.Area && m_dimensionGeometryB == GeometryDimension.Area))
			{
				return ((Matches(m_matrix[0, 0], GeometryDimension.True))
					&& (Matches(m_matrix[0, 2], GeometryDimension.True))
					&& (Matches(m_matrix[2, 0], GeometryDimension.True)));
			}
			
			if (m_dimensionGeometryA == GeometryDimension.Line && m_dimensionGeometryB == GeometryDimension.Line)
			{
				return (m_matrix[0, 0] == GeometryDimension.Line
					&& Matches(m_matrix[0, 2], GeometryDimension.True)
					&& Matches(m_matrix[2, 0], GeometryDimension.True)) ;
			}
			//For any other combination
			return false;
		}
		#endregion

		#region Matching methods

		/// <summary>
		/// Checks if the actual geometric relationship matches with the expected relationship
		/// </summary>
		/// <param name="actualDimensionValue">
		/// The actual value that the relationship has been set with
		/// </param>
		/// <param name="requiredDimension">
		/// The required dimension value to match with
		/// </param>
		/// <returns>
		/// True if values are matched; otherwise, False
		/// </returns>
		internal static bool Matches(GeometryDimension actualDimensionValue, GeometryDimension requiredDimension)
		{
			switch (requiredDimension)
			{
				case GeometryDimension.Any:
					return true;
				case GeometryDimension.True:
					// Any actual value of 0 or higher, meaning Point, Line or Area, counts as
					// True.
					return ((int)actualDimensionValue >= 0
						|| (actualDimensionValue == GeometryDimension.True));
				case GeometryDimension.False:
					return (actualDimensionValue == GeometryDimension.False);
				case GeometryDimension.Point:
					return (actualDimensionValue == GeometryDimension.Point);
				case GeometryDimension.Line:
					return (actualDimensionValue == GeometryDimension.Line);
				case GeometryDimension.Area:
					return (actualDimensionValue == GeometryDimension.Area);
				default:
					return false;
			}
		}

		/// <summary>
		/// Checks if the geometric relationship matches with the expected relationship
		/// </summary>
		/// <param name="requiredDimensionSymbols">
		/// </param>
		/// <returns>
		/// True if the geometric relationship is satisfied by the values
		/// specified in the expected intersection pattern
		/// </returns>
		public bool Matches(string requiredDimensionSymbols)
		{
			if (requiredDimensionSymbols == null)
			{
				throw new ArgumentNullException("requiredDimensionSymbols");
			}

			if (requiredDimensionSymbols.Length != 9)
			{
				throw new ArgumentException(Properties.Resources.ArgumentException_InvalidGeometricRelationshipSymbolsLength, "requiredDimensionSymbols");
			}

			for (int ai = 0; ai < 3; ai++)
			{
				for (int bi = 0; bi < 3; bi++)
				{
					// Symbol index 3*ai+bi uses the same row-major order as SetAtLeast(String).
					if (!Matches(m_matrix[ai, bi], ToDimensionValue(requiredDimensionSymbols[3 * ai + bi])))
					{
						return false;
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Checks if an instance of GeometricRelationship matches with a specific geometric relationship
		/// </summary>
		/// <param name="geometricRelationship">
		/// A relationship type to match with
		/// </param>
		/// <returns>
		/// True if the geometric relationship matches with the specified type; otherwise, false
		/// </returns>
		public bool Matches(GeometricRelationshipType geometricRelationship)
		{
			switch (geometricRelationship)
			{
				case GeometricRelationshipType.Contain:
					return this.Contains();
                case GeometricRelationshipType.Cross:
                    return this.Crosses();
                case GeometricRelationshipType.Disjoint:
                    return this.IsDisjoint();
                case GeometricRelationshipType.Intersect:
                    return this.Intersects();
                case GeometricRelationshipType.Overlap:
                    return this.Overlaps();
                case GeometricRelationshipType.Touch:
                    return this.Touches();
                case GeometricRelationshipType.Within:
                    return this.IsWithin();
				default:
					// A type not listed here always matches.
					return true;
			}
		}
		#endregion

		#region Update logic
		/// <summary>
		/// Updates the relationship based on a label
		/// </summary>
		/// <param name="label">
		/// </param>
		/// <remarks>
		/// <para>Updates the matrix with the dimensions of the intersection of the 
		/// locations of the two geometries given by the label.</para>
		/// </remarks>
		internal void Update(Label label)
		{
			// Where both On locations are known, the matrix cell is at least Line; for area labels
			// the left and right sides add Area cells.
			SetAtLeastIfValid(label.GetLocation(0, GeometryPosition.On),
				label.GetLocation(1, GeometryPosition.On),
				GeometryDimension.Line);
			if (label.IsArea())
			{
				SetAtLeastIfValid(label.GetLocation(0, GeometryPosition.Left),
					label.GetLocation(1, GeometryPosition.Left),
					GeometryDimension.Area);
				SetAtLeastIfValid(label.GetLocation(0, GeometryPosition.Right),
					label.GetLocation(1, GeometryPosition.Right),
					GeometryDimension.Area);
			}
		} 
		#endregion
    }
}
