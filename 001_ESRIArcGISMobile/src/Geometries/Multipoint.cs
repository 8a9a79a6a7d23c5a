using System;
using System.Collections.Generic;
using System.IO;

using ESRI.ArcGIS.Mobile.FeatureCaching;

namespace ESRI.ArcGIS.Mobile.Geometries
{
	/// <summary>
	/// Represents an instance of a ESRI.ArcGIS.Mobile.Geometries.Multipoint.  A 
	/// ESRI.ArcGIS.Mobile.Geometries.Multipoint is an ordered collection of 
	/// zero-Dimensional geometric ojbects.  The points in a Multipoint object are 
	/// are not connected or ordered in any way.
	/// </summary>
    /// <seealso cref="ESRI.ArcGIS.Mobile.Geometries.GeometryDimension">GeometryDimension Type</seealso>
    /// <seealso cref="ESRI.ArcGIS.Mobile.Geometries.GeometryType">GeometryType Type</seealso>
	/// <remarks>
	///<para>
	/// Multipoints can only have one part.  This part is a collection of 
	/// coordinates which are positions in the world that are not connected.  The 
	/// individual points of the Multipoint are <see cref="Coordinate"/> type.
	/// Coordinate do not share information in the sense that Lines and shapes 
	/// cannot be made from the points by connecting them.  
	///</para>
    ///<para>
    /// A Multipoint's boundary does not exist.  The set theoretic boundary of all 
    /// Multipoints is always the empty geometric object.  Hence, the BoundaryDimension
    /// of a Multipoint is always false since it has no boundary.
    ///</para>
	/// </remarks>
	/// <example>
	/// This example demonstrates how to define a Multipoint.
	/// <code>
	///	CoordinateCollection coordinates = new CoordinateCollection();
	///
	///	coordinates.Add(new Coordinate( 0, 0 ));
	///	coordinates.Add(new Coordinate( 10, 10 ));
	///	coordinates.Add(new Coordinate( 0, 10 ));
	///	coordinates.Add(new Coordinate( 0, 2 ));
	///	coordinates.Add(new Coordinate( 10, 2 ));
	///
	///	// create a new multipoint using a previously defined coordinate collecition
	///	Multipoint multipoint = new Multipoint( coordinates );
	/// </code>
	/// </example>
	public sealed class Multipoint : Geometry
	{
		/// <summary>
		///  
		/// Constructor for a Multipoint.  This constructor sets RaiseEvents to false
		/// internally, and restores it after initialization.  User code may set RaiseEvents
		/// to false in an effort to optimize performance when constructing large numbers of
		/// Multipoints in a tight performance-sensitive loop.  
		/// 
		/// Constructs a new Multipoint with the default properties.  The number of parts 
		/// default to one.
		/// 
		/// </summary>
		public Multipoint()
		{
			// Events are off while the single part is added, so OnGeometryChanged never sees a
			// PartAdded change here; with events on, that change type throws
			// InvalidOperationException.
			RaiseEvents = false;
			Parts.Add(new CoordinateCollection());
			RaiseEvents = true;
		}

		/// <summary>
		/// Constructs a new Multipoint based on the <see cref="CoordinateCollection"/> passed in.  This 
		/// constructor sets RaiseEvents to false
		/// internally, and restores it after initialization.  User code may set RaiseEvents
		/// to false in an effort to optimize performance when constructing large numbers of
		/// Multipoints in a tight performance-sensitive loop.  
		/// </summary>
		/// <param name="coordinates">A collection of coordinates that becomes the single 
		/// part of the multipoint</param>
		public Multipoint( CoordinateCollection coordinates )
		{
			// Same reason as the default constructor: adding the only part must not raise
			// PartAdded, which OnGeometryChanged rejects. The collection passed in becomes the
			// part itself, not a copy of it.
			RaiseEvents = false;
			Parts.Add(coordinates);
			RaiseEvents = true;
		}

        /// <summary>
        /// Returns the type of this Geometry.  May be of type Multipoint.
        /// 
        /// If the geometry being checked is a multi type, the result of
        /// Geometry.GeometryType or Geometry.Type is the most restrictive, 
        /// least descriptive type.  For example, if the geometry being checked is 
        /// a MultiLineString or MultiPolygon, the type will still be given as 
        /// GeometryType.Geometry or GeometryType.GeometryCollection
        /// </summary>
		public override GeometryType GeometryType
		{
            get {return GeometryType.Multipoint;}
		}

        /// <summary>
        /// Returns the expected Dimension of the boundary for a Multipoint.  For 
        /// Multipoints, the boundary is always the empty set.  Since there is no
        /// boundary, the Multipoint's boundary is always false.
        /// </summary>
        public override GeometryDimension BoundaryDimension
        {
            get { return GeometryDimension.False; }
        }

        /// <summary>
        /// Returns the expected Dimension  for a Multipoint.  
        /// </summary>
        public override GeometryDimension Dimension
        {
            get { return GeometryDimension.Point; }
        }

        /// <summary>
        /// Returns a system.string representing this Geometry.  Most
        /// consider the string representation of a Multipoint to be  "Multipoint".
        /// </summary>
		public override string ToString()
		{
			return Properties.Resources.GeometryType_Multipoint;
		}

		internal override int[] GetPartCounts()
		{
			int[] partCounts = new int[1];
			partCounts[0] = Coordinates.Count;
			return partCounts;
		}

		internal override ShapeType ESRIShapeType
		{
			get { return ShapeType.Multipoint;}
		}

        /// <summary>
        /// Returns true whenever the Multipoint contains no <see cref="Coordinate"/>s.
        /// </summary>
		public override bool IsEmpty
		{
			get 
			{
				return (Coordinates.Count == 0);
			}
		}

		/// <summary>
		/// Gets the <see cref="CoordinateCollection"/> of the single part of the Multipoint
		/// </summary>
		public CoordinateCollection Coordinates
		{
			// Every coordinate access goes through part 0, so the Multipoint relies on the
			// constructors having added exactly one part before any member is used.
			get { return Parts[0]; }
		}

		/// <summary>
		/// Returns a value indicating whether this Multipoint instance contains at least one
		/// coordinate (that is, is not empty) and contains exactly one Part.
		/// </summary>
		public override bool IsValid
		{
			get 
			{ 
				if (!base.IsValid)
					return false;

				if (this.Parts.Count != 1)
					return false;

				// A Multipoint with zero coordinates is reported as invalid even though it is a
				// legal empty geometry for IsEmpty.
				bool isValid = (Parts[0].Count > 0);
				return isValid;
			}
		}

		/// <summary>
		/// Checks internal validity state to report on whether this instance of a Multipoint contains
		/// valid coordinate data.
		/// </summary>
		/// <returns>Returns true if this object is in a valid state and false otherwise</returns>
		public override bool Validate()
		{
			return IsValid;
		}

		/// <summary>
		/// Imports a Multipoint Geometry from an input Stream.  Implicitly 
		/// disables RaiseEvents from the Multipoint.
		/// </summary>
		/// <param name="br">The Input Stream to read from.  This method does not 
		/// close the inputstream</param>
		protected override void ImportFromEsriShape(System.IO.BinaryReader br)
		{
			RaiseEvents = false;

			try
			{
				// The cast with "as" yields null when the reader does not wrap a MemoryStream, and
				// ToArray then throws NullReferenceException; callers must supply a memory-backed
				// reader.
				MemoryStream s = (br.BaseStream as MemoryStream);
				aldeVio.ByteBuffer b = new aldeVio.ByteBuffer(s.ToArray());

				aldeVio.OperatorImportFromESRIShape operat = (aldeVio.OperatorImportFromESRIShape)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.ImportFromESRIShape);

				//Execute with what should be a Multipoint
				aldeVio.Geometry geomFromESRIShape = operat.Execute(0,aldeVio.Geometry.GeometryType.Multipoint,b,null);

				aldeVio.MultiPoint esriPts = geomFromESRIShape as aldeVio.MultiPoint;

				// The count comes from the 2D coordinate array, so Z and M values in the shape are
				// dropped and only X and Y are copied.
				int ptCount = esriPts.GetCoordinates2D().Length;

				CoordinateCollection coordinates = new CoordinateCollection();

				//Create coordinates from the parts and add them to the multipoints coordinates.
				for (int i=0; i < ptCount; i++)
				{
					aldeVio.Point2D currPt = esriPts.GetXY(i);
					coordinates.Add(new Coordinate(currPt.x,currPt.y));
				}

				// The imported points replace the contents of part 0, which Coordinates always
				// reads, so the Multipoint keeps exactly one part.
				Coordinates.Clear();
				Coordinates.AddRange(coordinates);
			}
			finally
			{
				// Restoring events in finally keeps the geometry raising change notifications even
				// when the import throws.
				RaiseEvents = true;
			}

		}

		/// <summary>
		/// Exports a multipoint as an ESRI Shape.  The EsriShape returned uses 
		/// little endian encoding.
		/// </summary>
		/// <returns>Returns an array of bytes in little endian encoding containing the 
		/// ESRI Shape representation of the Multipoint.
		/// </returns>
		public override byte[] ExportToEsriShape()
		{
			//convert this geometry to a geometry compatible with the geometry engine
			aldeVio.Geometry pGeom = (this as IGeometry).ConvertGeometry();

			aldeVio.OperatorExportToESRIShape operat = (aldeVio.OperatorExportToESRIShape)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.ExportToESRIShape);

			aldeVio.ByteBuffer b = operat.Execute(0, pGeom, null);

			//copy the exported bytes
			byte[] retVal = new byte[b.Size()];
			// The buffer is copied byte by byte so the returned array stays valid after the buffer
			// is disposed.
			for (int i = 0; i < retVal.Length; i++)
				retVal.SetValue(b.ReadByte(i),i);

			b.Dispose();

			return retVal;
		}

        /// <summary>
        /// Creates an exact copy of the Multipoint.  All points and associated
        /// properties are copied, none are shared.  
        /// 
        /// To create a lightweight reference, assign the Multipoint to another
        /// Multipoint object.
        /// </summary>
		public override IGeometry Clone()
		{
			// The default constructor already creates the empty single part, so the clone only
			// needs its coordinates filled in.
			Multipoint cloneMultipoint = new Multipoint();
			// Events are off for the bulk copy so one CoordinateAdded notification is not raised
			// per cloned point; finally turns them back on even if a Clone call throws.
			cloneMultipoint.RaiseEvents = false;

			try
			{
				foreach (Coordinate coordinate in Coordinates)
				{
					cloneMultipoint.Coordinates.Add(coordinate.Clone());
				}
			}
			finally
			{ cloneMultipoint.RaiseEvents = true; }	

			return cloneMultipoint;

		}

        /// <summary>
        /// Evaluates whether the instance geometry is of equivalent shape and size to another 
        /// geometry other.
        /// 
        /// True if the instance geometry is the same as another geometry.  This method evaluate the 
        /// <see cref="ESRI.ArcGIS.Mobile.Geometries.Coordinate">coordinate</see>.  if thier count and location are the same, 
        /// the other element properties of the Shape objects are ignored, such as any Z- and M- values.
        /// </summary>
        /// <param name="other">The other geometry to compare to.</param>
        /// <returns>True if the geometries are of equivalent shape and size, otherwise false.</returns>
		public override bool EquivalentTo(IGeometry other)
		{
			if (other == null)
				return false;

			Multipoint otherAsMPoint = other as Multipoint;
			if (otherAsMPoint == null)
				return false;

			// Different counts can never match, so this cheap check avoids copying and sorting
			// both lists.
			if (Coordinates.Count != otherAsMPoint.Coordinates.Count)
				return false;

			//Have to sort both lists first.
			CoordinateCollection thisSortedCoords = new CoordinateCollection(Coordinates);
			CoordinateCollection otherSortedCoords = new CoordinateCollection(otherAsMPoint.Coordinates);
			
			thisSortedCoords.Sort();
			otherSortedCoords.Sort();

			return thisSortedCoords.EquivalentTo(otherSortedCoords);
		}

        /// <summary>
        /// Clears the coordinates from the instance Multipoint.
        /// </summary>
        /// <seealso cref="ESRI.ArcGIS.Mobile.Geometries.Multipoint.Coordinates">Multipoint.Coordinate Property</seealso>
        /// <seealso cref="ESRI.ArcGIS.Mobile.Geometries.Coordinate">Coordinate Type</seealso>
        public override void Clear()
        {
            // Clearing the part reaches OnGeometryChanged only if the collection raises a Cleared
            // change; when it does, that change type throws.
            Coordinates.Clear();
        }

        /// <summary>
        /// Called implicitly when a geometry has been modified or is explicitly fired
        /// by user code when the intance geometry has been modified.  This method checks
        /// to see whether the event <see cref="GeometryChanged"/> should be handled
        /// </summary>
        /// <param name="e"><see cref="GeometryChangedEventArgs"/> for this Geometry</param>
        /// <seealso cref="Geometry.UpdateBounds">ESRI.ArcGIS.Mobile.Geometries.Geometry.UpdateBounds</seealso>
        protected override void OnGeometryChanged(GeometryChangedEventArgs e)
        {
            try
            {
                // Part changes and clearing are refused because a Multipoint must keep exactly one
                // part; the base handler still runs through finally, so it sees the change even
                // when this method throws.
                switch (e.GeometryChangedType)
                {
                        //We can't add or delete a part to a Multipoint so raise an invalid opertiona exception
                    case GeometryChangedType.PartAdded:
                    // No break is needed here: the empty cases fall through to the Cleared case
                    // and share its throw.
                    case GeometryChangedType.PartDeleted:

                        //We can't clear all Coordinates to a Multipoint.  A Multipoint must have at least oone
                        //Coordinate.  
                    case GeometryChangedType.Cleared:
                        throw new System.InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidMultipointOperation);
                }
            }
            finally
            {
                base.OnGeometryChanged(e);
            }
        }

		/// <summary>
		/// Returns 0 always.  Multipoints only have one part.
		/// </summary>
		/// <seealso cref="CoordinateCollection.CurrentCoordinateIndex"/>
		public override int CurrentPartIndex
		{
			get
			{
				return 0;
			}
			// The setter ignores its value so the part index can never move away from 0.
			set
			{
				return;
			}
		}

		/// <summary>
		/// Adds a single coordinate at the end of this Multipoint.
		/// </summary>
		/// <param name="coordinate">A <see cref="Coordinate"/> to add at the end of this Multipoint</param>
		/// <seealso cref="Coordinate">Coordinate Type</seealso>
		/// <seealso cref="AddCoordinates">AddCoordinates Method</seealso>
		/// <exception cref="System.ArgumentNullException">Thrown when the argument <paramref name="coordinate"/> is null.</exception>
		public override void AddCoordinate(Coordinate coordinate)
		{
			if (coordinate == null)
				throw new ArgumentNullException("coordinate");

			// Events stay off while the coordinate is added and the index moved, so exactly one
			// CoordinateAdded change is raised afterwards instead of intermediate ones.
			RaiseEvents = false;

			CurrentPart.Add(coordinate);
			// The new coordinate becomes current. For example, with 3 points before the add, the
			// count becomes 4 and CurrentCoordinateIndex becomes 3.
			CurrentCoordinateIndex = CurrentPart.Count - 1;

			RaiseEvents = true;
			
			//fire a new event for this method
			GeometryChangedEventArgs e = new GeometryChangedEventArgs(GeometryChangedType.CoordinateAdded,
																CurrentPartIndex,-1,CurrentCoordinateIndex,-1,1);
			OnGeometryChanged(e);
		}

		/// <summary>
		/// Adds a collection of coordinates to the end of the Multipoint in order parsed in.
		/// </summary>
		/// <param name="coordinates">A <see cref="CoordinateCollection"/> object to add to add to the end of this Multipoint in the order
		/// parsed</param>
		/// <seealso cref="CoordinateCollection">CoordinateCollection Type</seealso>
		/// <seealso cref="AddCoordinate">AddCoordinate Method</seealso>
		/// <exception cref="System.ArgumentNullException">Thrown when the argument <paramref name="coordinates"/> is null.</exception>
		public override void AddCoordinates(CoordinateCollection coordinates)
		{
			if (coordinates == null)
				throw new ArgumentNullException("coordinates");

			if (coordinates.Count == 0)
				return;

			// The count before the append is the index of the first added coordinate. For example,
			// 5 existing points plus 3 added give an event start of 5 and a range length of 3.
			int leftInsertGap = CurrentPart.Count;

			RaiseEvents = false;

			CurrentPart.AddRange(coordinates);
			CurrentCoordinateIndex = CurrentPart.Count - 1;

			RaiseEvents = true;
			
			//fire a new event for this method
			GeometryChangedEventArgs e = new GeometryChangedEventArgs(GeometryChangedType.RangeCoordinatesAdded,CurrentPartIndex,-1,leftInsertGap,-1,coordinates.Count);
			OnGeometryChanged(e);
		}
	    
		/// <summary>
		/// Inserts a coordinate <see cref="CoordinateCollection.CurrentCoordinateIndex"/>'s on the existing Multipoint.
		/// All coordinates after the have the CurrentCoordinateIndex will be shifted up one.
		/// </summary>
		/// <param name="coordinate">The <see cref="Coordinate"/> to insert on top of the coordinate at 
		/// the <see cref="CoordinateCollection.CurrentCoordinateIndex"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown when the argument <paramref name="coordinate"/> is null.</exception>
		public override void InsertCoordinate(Coordinate coordinate)
		{
			if (coordinate == null)
				throw new ArgumentNullException("coordinate");

			// With no points or no current coordinate there is no position to insert at, so the
			// coordinate is appended instead.
			if (CurrentPart.Count == 0 || CurrentCoordinateIndex < 0)
			{
				AddCoordinate(coordinate);
				return;
			}

			// The new coordinate takes the current index and the old one shifts up;
			// CurrentCoordinateIndex is left unchanged, so it now points at the inserted
			// coordinate.
			CurrentPart.Insert(CurrentCoordinateIndex,coordinate);
		}

		/// <summary>
		/// Inserts a range of coordinates sequentially in the order parsed into an instance Multipoint
		/// <see cref="CoordinateCollection.CurrentCoordinateIndex"/>'s on the existing Multipoint.
		/// All coordinates after the have the CurrentCoordinateIndex will be shifted up one so that they
		/// are inserted sequentially into the part's coordinate at <see cref="CoordinateCollection.CurrentCoordinateIndex">CurrentCoordinateIndex</see>
		/// that was inserted into.  
		/// </summary>
		/// <param name="coordinates">A CoordinateCollection to be inserted into the 
		/// instance Multipoint at the <see cref="CoordinateCollection.CurrentCoordinateIndex"/>.  The
		/// coordinates are added to the coordinates collection of said part.</param>
		/// <exception cref="System.ArgumentNullException">The argument coordinates is null.</exception>
		public override void InsertCoordinates(CoordinateCollection coordinates)
		{
			if (coordinates == null)
				throw new ArgumentNullException("coordinates");

			if (coordinates.Count == 0)
				return;

			if (CurrentPart.Count == 0 || CurrentCoordinateIndex < 0)
			{
				AddCoordinates(coordinates);
				return;
			}

			// No change event is raised by this method itself.
			CurrentPart.InsertRange(CurrentCoordinateIndex,coordinates);
		}

		/// <summary>
		/// Inserts a <see cref="Coordinate"/> after the CurrentCoordinateIndex in the Multipoint.
		/// </summary>
		/// <param name="coordinate">A <see cref="Coordinate"/> to be inserted after the Current 
		/// Coordinate Index</param>
        /// <exception cref="System.ArgumentNullException">Thrown when the argument <paramref name="coordinate"/> is null.</exception>
		public override void InsertCoordinateAfter(Coordinate coordinate)
		{
			if (coordinate == null)
				throw new ArgumentNullException("coordinate");

			if (CurrentPart.Count == 0 || CurrentCoordinateIndex < 0)
			{
				AddCoordinate(coordinate);
				return;
			}

			// After inserting at index+1 the index is advanced so the new coordinate becomes
			// current. For example, a current index of 2 inserts at 3 and the index becomes 3.
			CurrentPart.Insert(CurrentCoordinateIndex+1,coordinate);
			CurrentCoordinateIndex++;
		}

		/// <summary>
		/// Inserts a range of <see cref="Coordinate">Coordinates</see> contained in a CoordinateCollection after 
		/// the CurrentCoordinateIndex of the Multipoint one.  
		/// </summary>
		/// <param name="coordinates">A collection of Coordinates to insert after the 
		/// active <see cref="CoordinateCollection.CurrentCoordinateIndex">CoordinateCollection.CurrentCoordinateIndex</see>.
		/// </param>
        /// <exception cref="System.ArgumentNullException">Thrown when the argument <paramref name="coordinates"/> is null.</exception>
		public override void InsertCoordinatesAfter(CoordinateCollection coordinates)
		{
			if (coordinates == null)
				throw new ArgumentNullException("coordinates");

			if (coordinates.Count == 0)
				return;

			if (CurrentPart.Count == 0 || CurrentCoordinateIndex < 0)
			{
				AddCoordinates(coordinates);
				return;
			}

			CurrentPart.InsertRange(CurrentCoordinateIndex+1,coordinates);
			// The index moves to the last inserted coordinate. For example, a current index of 2
			// with 3 inserted coordinates fills 3 to 5 and the index becomes 5.
			CurrentCoordinateIndex = CurrentCoordinateIndex + coordinates.Count;
		}
	}
}
