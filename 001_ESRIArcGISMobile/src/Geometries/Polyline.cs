using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics.CodeAnalysis;
using aldeVio;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.Geometries
{
	/// <summary>
	/// A polyline is a geometry with polyline behavior. A polyline has one or more parts
	/// which are connected sequence of two or more points. Those parts could be disjointed or
	/// intersect each other.
	///
	/// ArcGIS Mobile uses managed code to implement its geometry functionality
	/// </summary>
	/// <seealso cref="Multipoint"/>
	/// <seealso cref="Polygon"/>
	public sealed class Polyline : Geometry
	{
		/// <summary>
		/// Cached length. A negative value means it has not been computed yet. OnGeometryChanged
		/// resets it to -1 so that Length recomputes it on the next read.
		/// </summary>
		double _length = -1;

		/// <overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="Polyline"/> class.
		/// </summary>
		/// </overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="Polyline"/> class.
		/// </summary>
		/// <remarks>
		/// When a polyline is constructed by calling this default constructor, the properties
		/// have the following values:
		/// <list type="table">
		/// <listheader>
		/// <term>Property</term>
		/// <description>Value</description>
		/// </listheader>
		/// <item>
		/// <term><see cref="Geometry.Envelope"/></term>
		/// <description>An empty <see cref="Envelope"/></description>
		/// </item>
		/// <item>
		/// <term><see cref="Geometry.PartCount"/></term>
		/// <description>Zero</description>
		/// </item>
		/// <item>
		/// <term><see cref="Geometry.CurrentPartIndex"/></term>
		/// <description>Negative one</description>
		/// </item>
		/// <item>
		/// <term><see cref="Geometry.CurrentCoordinateIndex"/></term>
		/// <description>Negative one</description>
		/// </item>
		/// <item>
		/// <term><see cref="PartCount"/> and <see cref="IsValid"/> and <see cref="IsEmpty"/></term>
		/// <description>For more information, see Validation and IsEmpty</description>
		/// </item>
		/// </list>
		///</remarks>
		public Polyline()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Polyline"/> class for one part.
		/// </summary>
		/// <overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="Polyline"/> class.
		/// </summary>
		/// </overloads>
		/// <remarks>
		/// When a polyline is constructed by calling this constructor, the properties
		/// have the following values:
		/// <list type="table">
		/// <listheader>
		/// <term>Property</term>
		/// <description>Value</description>
		/// </listheader>
		/// <item>
		/// <term><see cref="Geometry.Envelope"/></term>
		/// <description>The envelope surrounding the coordinate collection</description>
		/// </item>
		/// <item>
		/// <term><see cref="Geometry.PartCount"/></term>
		/// <description>One</description>
		/// </item>
		/// <item>
		/// <term><see cref="Geometry.CurrentPartIndex"/></term>
		/// <description>Zero</description>
		/// </item>
		/// <item>
		/// <term><see cref="Geometry.CurrentCoordinateIndex"/></term>
		/// <description>Negative one unless the <paramref name="part"/> has one or more coordinates, in which case the last coordinate index.</description>
		/// </item>
		/// <item>
		/// <term><see cref="PartCount"/> and <see cref="IsValid"/> and <see cref="IsEmpty"/></term>
		/// <description>For more information, see Polyline Validation and Polyline IsEmpty</description>
		/// </item>
		/// </list>
		///</remarks>
		///
		/// <param name="part">
		///		The <see cref="CoordinateCollection"/> that forms this polyline.</param>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="part"/> is <lang cref="null"/>.
		///</exception>
		/// <overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="Polyline"/> class.
		/// </summary>
		/// </overloads>
		public Polyline(CoordinateCollection part)
		{
			// Events stay off while the part is added, so building the polyline raises no change
			// notification. AddPart moves CurrentPartIndex forward by one, and setting it to zero
			// afterwards pins it to the only part whatever its starting value was.
			this.RaiseEvents = false;
			this.AddPart(part);
			this.CurrentPartIndex = 0;
			this.RaiseEvents = true;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Polyline"/> class from the coordinate counts of its parts
		/// and a flat sequence of x and y values.
		/// </summary>
		/// <param name="partCounts">The number of coordinates in each part.</param>
		/// <param name="xyValues">The x and y values of all the parts, one after another.</param>
		internal Polyline(int[] partCounts, double[] xyValues)
		{
			// Events stay off until every part has been added, so building the polyline raises no
			// change notifications.
			this.RaiseEvents = false;
			int offset = 0;
			foreach (int partCount in partCounts)
			{
				// Each coordinate takes two values, x then y, so the offset advances by twice the
				// part's count. For example, counts { 2, 3 } read values 0 to 3 for the first part
				// and values 4 to 9 for the second.
				int valueCount = partCount << 1;
				this.AddPart(new CoordinateCollection(xyValues, offset, valueCount));
				offset += valueCount;
			}
			this.RaiseEvents = true;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Polyline"/> class for multiple parts.
		/// </summary>
		/// <remarks>
		///	When a polyline is constructed by calling this constructor:
		///	<list type="bullet">
		///		<item>
		///			<description>Each coordinate collection is copied into an inner coordinate collection.</description>
		///		</item>
		///		<item>
		///			<description>The <see cref="Geometry.Envelope"/> becomes the minmimal bounding rectangle of the added coordinates</description>
		///		</item>
		///		<item>
		///			<description><see cref="Geometry.PartCount"/> is equal to the number of the added coordinate collections containing at least one <see cref="Coordinate"/>.</description>
		///		</item>
		///		<item>
		///			<description><see cref="Geometry.CurrentPartIndex"/> is zero.</description>
		///		</item>
		///		<item>
		///			<description><see cref="Geometry.CurrentCoordinateIndex"/> is negative one unless the any of the added coordinate collection contains one or more coordinates, in which case the last coordinate index.</description>
		///		</item>
		///		<item>
		///		<item>
		///		<term><see cref="PartCount"/> and <see cref="IsValid"/> and <see cref="IsEmpty"/></term>
		///		<description>For more information, see Polyline Validation and Polyline IsEmpty</description>
		///		</item>
		///	<list>
		///</remarks>
		///
		/// <param name="parts">The sequence of <see cref="CoordinateCollection"/> objects.</param>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="parts"/> is <lang cref="null"/>.
		///</exception>
		public Polyline(IEnumerable<CoordinateCollection> parts)
		{
			// Each part goes through AddPart, which throws ArgumentNullException for a null part.
			// Events are off, so no notification is raised for each part.
			this.RaiseEvents = false;
			foreach (var part in parts)
			{
				this.AddPart(part);
			}
			this.RaiseEvents = true;
		}

		/// <summary>
		/// Raises the <see cref="Geometry.GeometryChanged"/> event.
		/// </summary>
		/// <param name="e">
		///		The information about the events. This cannot be <lang cref="null"/>.</param>
		protected override void OnGeometryChanged(GeometryChangedEventArgs e)
		{
			// The cache is reset before the base raises the event, so a handler that reads Length
			// gets a freshly computed value. The finally still raises the event if the reset
			// throws.
			try
			{
				_length = -1;
			}
			finally
			{
				base.OnGeometryChanged(e);
			}
		}

		/// <summary>
		/// Gets the type of this geometry.
		/// </summary>
		public override GeometryType GeometryType
		{
			get { return GeometryType.Polyline; }
		}

		/// <summary>
		/// Shape type reported for conversion to and from the binary shape format.
		/// </summary>
		internal override ShapeType ESRIShapeType
		{
			get { return ShapeType.Polyline; }
		}

		/// <summary>
		/// Returns a string that represents the current polyline.
		/// </summary>
		/// <returns>
		///		A string that represents the current polyline.
		///</returns>
		[SuppressMessage("Microsoft.Globalization", "CA1303:DoNotPassLiteralsAsLocalizedParameters", MessageId = "ESRI.ArcGIS.Mobile.Shared.Properties.Resources.GetString(System.String)", Justification = "Returns Resource String")]
		public override string ToString()
		{
			return Resources.GeometryType_Polyline;
		}

		/// <overloads>
		/// <summary>
		///
		///	<list type="bullet">
		///		<item>
		///			<description>Gets a value indicating whether this geometry is empty.</description>
		///		</item>
		///		<item>
		///			<description>Gets a value indicating whether this geometry is valid.</description>
		///		</item>
		///		<item>
		///			<description>Gets the dimension of this geometry.</description>
		///		</item>
		///		<item>
		///			<description>Gets the dimension of this geometry's boundary.</description>
		///		</item>
		///		<item>
		///			<description>Gets the number of parts in this multipoint.</description>
		///		</item>
		///	</list>
		///	</summary>
		///	<remarks>
		///		<para>A multipoint is not valid when its <see cref="Geometry.PartCount"/> is zero and its
		///		<see cref="Geometry.CurrentPartIndex"/> is greater than -1 or
		///		when its <see cref="Geometry.CurrentPartIndex"/> is greater than <see cref="Geometry.PartCount"/>
		///		or when the minimal bounding geometry of all the contained coordinates is not equal to the
		///		geometry's <see cref="Geometry.Envelope"/>.
		///		</para>
		///		<para>
		///		A multipoint is empty when its <see cref="Geometry.PartCount"/> is zero.
		///		</para>
		///	</remarks>
		///	<returns>
		///		A <lang cref="bool"/>indicating whether this polyline is empty.
		///		A <lang cref="bool"/>indicating whether this geometry is valid.
		///		The dimension of this geometry.
		///		The dimension of this geometry's boundary.
		///		The number of parts in this multipoint.
		///	</returns>
		///	<returns>
		///		<para>
		///		True if <see cref="Geometry.IsValid"/> is true and the polyline contains no points; otherwise false.</para>
		///		<para>
		///		A <lang cref="bool"/> indicating whether this polyline is empty.
		///		A <lang cref="bool"/> indicating whether this geometry is valid.
		///		The <see cref="GeometryDimension"/> of this geometry.
		///		The <see cref="GeometryDimension"/> of this geometry's boundary.
		///		The number of parts in this multipoint.
		///		</para>
		///	</returns>
		/// <value>
		///		<para>True if <see cref="Geometry.PartCount"/> equals zero; otherwise false.</para>
		///		<para>True if <see cref="Geometry.PartCount"/> is greater than zero and the any of the parts has at least two coordinates
		///		contains two or more coordinates, otherwise false.</para>
		///		<para>The <see cref="GeometryDimension"/> of this geometry.</para>
		///		<para>The <see cref="GeometryDimension"/> of this geometry's boundary.</para>
		///		<para>The number of parts in this multipoint.</para>
		///	</value>
		public override bool IsEmpty
		{
			// Empty when there are no parts or every part has zero coordinates. A single
			// coordinate anywhere makes the polyline non-empty, even though IsValid is then false.
			get
			{
				if (this.Parts.Count < 1)
				{
					return true;
				}

				for (int i = 0; i < this.Parts.Count; i++)
				{
					if (Parts[i].Count > 0)
					{
						return false;
					}
				}
				return true;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this geometry is valid.
		/// </summary>
		/// <remarks>
		///		<para>
		///		A multipoint is not valid when: its <see cref="Geometry.PartCount"/> is zero and its
		///		<see cref="Geometry.CurrentPartIndex"/> is greater than negative one or
		///		when its <see cref="Geometry.CurrentPartIndex"/> is greater than <see cref="Geometry.PartCount"/>
		///		minus one or when the minimal bounding geometry of all the contained coordinates is not equal to the
		///		geometry's <see cref="Geometry.Envelope"/>.
		///		</para>
		///	</remarks>
		///	<value>
		///		<para>
		///		A <lang cref="bool"/> indicating whether this geometry is valid.
		///		</para>
		///		<para>
		///		True if All the parts of the this polyline are not <lang cref="null"/>, each
		///		part contains two or more coordinates and <see cref="Geometry.IsValid"/> is true; otherwise false.
		///		</para>
		///		<para>True if O <= <see cref="Geometry.CurrentPartIndex"/> < <see cref="Geometry.PartCount"/> and
		///		all the polyline parts form a minimal bounding rectangle equal to Envelope; otherwise false.
		/// </para>
		///	</value>
		public override bool IsValid
		{
			get
			{
				// On top of the base checks, a valid polyline needs at least one part, and every
				// part needs two or more coordinates by both Count and SafeCount.
				if (!base.IsValid)
				{
					return false;
				}

				if (this.Parts.Count < 1)
				{
					return false;
				}

				foreach (CoordinateCollection part in this.Parts)
				{
					if (part.Count < 2 || part.SafeCount < 2)
					{
						return false;
					}
				}

				return true;
			}
		}

		/// <summary>
		/// Validates the polyline.
		/// </summary>
		/// <remarks>
		///	<para>
		/// The <see cref="Validate"/> method first make sure that the Geometry is valid, that it contains only
		/// valid parts. Then It removes all duplicated adjacent coordinates then it checks the number
		/// of  the remaining coordinates of each part in the <see cref="Parts"/> collection. If the number of the part
		/// coordinates is less than two coordinates, it removes the part. If all of the remaining parts are
		/// of zero length, the method returns
		/// False. Otherwise it returns True.
		/// </para>
		/// </remarks>
		/// <returns>
		/// True if this Polyline is still valid (not empty) after validation; otherwise false.
		/// </returns>
		public override bool Validate()
		{
			// An invalid polyline is left untouched. The loop runs backwards so that RemoveAt does
			// not shift parts that have not been visited yet. A part is dropped when
			// RemoveDuplicatedCoordinates leaves it with fewer than two coordinates. If every part
			// is dropped, IsValid and so the result are false.
			if (!IsValid)
			{
				return false;
			}
			for (int i = this.Parts.Count - 1; i >= 0; i--)
			{
				Parts[i].RemoveDuplicatedCoordinates();
				if (Parts[i].Count < 2)
				{
					Parts.RemoveAt(i);
				}
			}
			return IsValid;
		}

		/// <summary>
		/// Gets the dimension of this geometry.
		/// </summary>
		///
		///
		/// <seealso cref="GeometryDimension"/>.</returns>
		public override GeometryDimension Dimension
		{
			get { return GeometryDimension.Line; }
		}

		/// <summary>
		/// Gets the dimension of this geometry's boundary.
		/// </summary>
		/// <seealso cref="GeometryDimension"/>.</returns>
		public override GeometryDimension BoundaryDimension
		{
			get { return GeometryDimension.Point; }
		}

		/// <summary>
		/// Total number of coordinates across all parts. It is zero when there are no parts.
		/// </summary>
		internal int PointCount
		{
			get
			{
				int count = 0;
				foreach (CoordinateCollection part in Parts)
				{
					count += part.Count;
				}
				return count;
			}
		}

		/// <summary>
		/// The reader's base stream must be a MemoryStream, or the cast throws
		/// InvalidCastException. ToArray copies the whole stream whatever its current Position is,
		/// so the shape must start at the beginning of the stream.
		/// </summary>
		protected override void ImportFromEsriShape(BinaryReader br)
		{
			//Native Geometry does not support streams. Reading the whole stream.
			//This should be fast for geometries because normally each geometry in the stream does not exceed the bufferSize

			ByteBuffer byteBuffer = new ByteBuffer(((MemoryStream)br.BaseStream).ToArray());
			var gen = (OperatorImportFromESRIShape)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.ImportFromESRIShape);
			aldeVio.Geometry sdkGeometry = gen.Execute(0, aldeVio.Geometry.GeometryType.Polyline, byteBuffer, null);

			// Events stay off while parts are rebuilt from the native paths. The finally turns
			// them back on even if reading a path throws.
			this.RaiseEvents = false;
			try
			{
				CoordinateCollection coords = new CoordinateCollection();
				var poly = sdkGeometry as aldeVio.Polyline;
				// Each native path becomes one part. The inner loop treats GetPathEnd as one past
				// the last point of the path.
				for (int pathIndex = 0, pathCount = poly.GetPathCount(); pathIndex < pathCount; pathIndex++)
				{
					int pathStart = poly.GetPathStart(pathIndex);
					int pathEnd = poly.GetPathEnd(pathIndex);
					for (int ptIndex = pathStart; ptIndex < pathEnd; ptIndex++)
					{
						aldeVio.Point2D nativePoint = poly.GetXY(ptIndex);
						coords.Add(new Coordinate(nativePoint.x, nativePoint.y));
					}
					this.AddPart(coords);
					coords.Clear();
				}
			}
			finally
			{
				this.RaiseEvents = true;
			}
		}

		/// <summary>
		/// Exports ArcGIS Mobile geometry to an ESRI Shape Buffer
		/// </summary>
		/// <exception cref="System.ArgumentException">The geometry can not be exported.</exception>
		/// <returns>byte[]</returns>
		public override byte[] ExportToEsriShape()
		{
			// The native buffer is copied byte by byte into a managed array and then disposed, so
			// the returned array does not depend on it.
			aldeVio.Geometry esriMobileGeometry = ((IGeometry)this).ConvertGeometry();

			var gen = (OperatorExportToESRIShape)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.ExportToESRIShape);
			ByteBuffer esriShapeBuffer = gen.Execute(0, esriMobileGeometry, null);

			byte[] buffer = new byte[esriShapeBuffer.Size()];
			for (int i = 0; i < buffer.Length; i++)
			{
				buffer.SetValue(esriShapeBuffer.ReadByte(i), i);
			}

			esriShapeBuffer.Dispose();

			return buffer;
		}

		/// <summary>
		/// Gets the geometric length of this polyline.
		/// </summary>
		public double Length
		{
			get
			{
				// The length is computed through a native conversion only when the cache is
				// negative. A length of zero is cached like any other value and is not recomputed
				// until the geometry changes.
				if (_length < 0)
				{
					var nativePolyline = (aldeVio.Polyline)((IGeometry)this).ConvertGeometry();
					_length = nativePolyline.CalculateLength2D();
				}

				return _length;
			}
		}

		/// <overloads>
		/// <summary>
		///		<list type="bullet">
		///			<item>
		///				<description>Compares this polyline to the supplied polyline and returns a value that indicates whether they're equivalent.</description>
		///			</item>
		///			<item>
		///				<description>Determines whether the specified object is equal to this one.</description>
		///			</item>
		///		</list>
		///	</summary>
		///	<remarks>
		///		Two polylines are equal when each one of them has the same number of parts and each part is equivalent
		///		to its counterpart on the other polyline.
		///	</remarks>
		///	<param name="other">The geometry to test.</param.
		///	<returns>
		///		<lang name="true">When both geometries are equivalent; otherwise false.</lang>
		///		<br/>
		///		<lang name="true">When both polylines have the same number of parts and each part is equivalent
		///		to its counterpart on the other polyline; otherwise false.</lang>
		///	</returns>
		public override bool EquivalentTo(IGeometry other)
		{
			// The result is false for null or for any geometry that is not a Polyline. Part order
			// does not matter, because each part here is compared against every part of the other
			// polyline. The Count check skips the coordinate comparison for parts of different
			// sizes.
			if (other == null)
			{
				return false;
			}

			Polyline otherPolyline = other as Polyline;

			if (otherPolyline == null)
			{
				return false;
			}

			if (PartCount != otherPolyline.PartCount)
			{
				return false;
			}

			for (int idx1 = 0; idx1 < PartCount; idx1++)
			{
				CoordinateCollection coll1 = GetPart(idx1);
				bool found = false;
				for (int idx2 = 0; idx2 < otherPolyline.PartCount; idx2++)
				{
					CoordinateCollection coll2 = otherPolyline.GetPart(idx2);
					if (coll1.Count == coll2.Count && coll1.EquivalentTo(coll2))
					{
						found = true;
						break;
					}
				}

				if (!found)
				{
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Creates a new polyline that is a deep copy of the current instance.
		/// </summary>
		/// <returns>A copy of the polyline.</returns>
		/// <seealso cref="Geometry.Clear"/>
		public override IGeometry Clone()
		{
			// Each part is cloned before it is added, so later edits to one polyline do not reach
			// the other. Events on the copy stay off while parts are added, and the finally turns
			// them back on.
			var cloned = new Polyline();

			cloned.RaiseEvents = false;
			try
			{
				foreach (CoordinateCollection ptColl in Parts)
				{
					cloned.AddPart(ptColl.Clone());
				}
			}
			finally
			{
				cloned.RaiseEvents = true;
			}
			return cloned;
		}

		/// <summary>
		/// Clears the polyline of all points, parts attributes, points attributes.
		/// </summary>
		/// <remarks>
		///		<para>
		///		After calling this method, the <seealso cref="Geometry.PartCount"/> is zero,
		///		<seealso cref="Geometry.Envelope"/> is an empty envelope; The <seealso cref="Geometry.IsEmpty"/>
		///		is true, <seealso cref="Geometry.CurrentPartIndex"/> is negative one, <seealso cref="Geometry.CurrentCoordinateIndex"/> is negative one and
		///		the <seealso cref="Geometry.IsValid"/> is true.
		///		</para>
		///	</remarks>
		/// <seealso cref="Geometry.Clone"/>
		public override void Clear()
		{
			// The parts collection is emptied and no part is current any more.
			Parts.Clear();
			CurrentPartIndex = -1;
		}

		/// <summary>
		/// Gets the number of the contained coordinate collections.
		/// of a polyline.
		/// </summary>
		///	<remarks>
		///		The <seealso cref="PartCount"/> property gets the number of the contained coordinate collections in this polyline.
		///		Each part contains a polyline part geometry.
		///	</remarks>
		/// <value>An integer representing the number of the contained coordinate collections.</value>
		/// <seealso cref="Geometry.IsValid"/>.
		public Int32 PartCount
		{
			get { return Parts.Count; }
		}

		/// <summary>
		/// Gets the coordinate collections at a specified index.
		/// </summary>
		/// <param name="partIndex">The zero-based index of the coordinate collection to get.</param>
		/// <remarks>
		///		The <paramref name="partIndex"/> represent the index of the coordinate collection that forms a polyline part.
		///		This method is a shortcut to Part indexer allowing access to the parts using coordinates
		///		collection.
		/// </remarks>
		/// <returns>The <lang name="CoordinateCollection"/> at the given <paramref name="partIndex"/>.</returns>
		/// <exception cref="ArgumentOutOfRangeException">
		///	<paramref name="partIndex"/> is less than zero or is greater than <see cref="Polyline.PartCount"/> minus one.
		/// </exception>
		public CoordinateCollection GetPart(int partIndex)
		{
			return Parts[partIndex];
		}

		/// <summary>
		/// Inserts a coordinates collection into a specified index in <see cref="Polyline"/>.
		/// </summary>
		/// <param name="partIndex">The zero-based index into which <paramref name="part">the coordinates collection</paramref> should be inserted</param>
		/// <param name="part">
		///		The <see cref="part"/> to be inserted.
		///		The reference is added to the <see cref="Parts"/> collection. All the properties
		///		of the polyline are updated.</param>
		///	<remarks>
		///		Parts are usually inserted in a Z, M order.
		///		When two part are overlapping, the smaller part must precede the larger part, so that the small
		///		part is not obscured. The Container zooms in the inserted part automatically when
		///		the zoomInParts is true.<para>When a polyline part is inserted, the Index properties are
		///		adjusted to point to the newly inserted part</para>
		///	</remarks>
		///
		/// <exception cref="ArgumentNullException"><paramref name="part"/> is a null reference
		///	(Nothing in Visual Basic).</exception>
		/// <exception cref="ArgumentOutOfRangeException">
		///	<paramref name="partIndex"/> is less than zero or is greater than <see cref="Polyline.PartCount"/>.
		///	 </exception>
		public void InsertPart(int partIndex, CoordinateCollection part)
		{
			if (part == null)
			{
				throw new ArgumentNullException("part");
			}
			// CurrentPartIndex is not adjusted here, unlike in AddPart.
			Parts.Insert(partIndex, part);
		}

		/// <summary>
		/// Adds a coordinates collection at the end of the <see cref="Polyline"/>.
		/// </summary>
		/// <remarks>
		///		Parts are always added in a Z, M order.When a polyline part is inserted, the <see cref="Geometry.CurrentPartIndex"/> properties are
		///		adjusted to point to the newly inserted part.
		///		The polylinePart must always exist in memory. If the polylinePart object is removed from memory,
		///		then an exception is thrown when the polylinePart result is accessed.
		///	</remarks>
		///
		/// <exception cref="ArgumentNullException"><paramref name="part"/> is a null reference
		///	(Nothing in Visual Basic).</exception
		/// <seealso cref="InsertPart"/></remarks>
		/// <seealso cref="InsertPart"/>
		public void AddPart(CoordinateCollection part)
		{
			if (part == null)
			{
				throw new ArgumentNullException("part");
			}

			// CurrentPartIndex moves forward by one. It lands on the new part only when it pointed
			// at the previous last part; from -1 on an empty polyline it becomes 0.
			Parts.Add(part);
			CurrentPartIndex++;
		}

		/// <summary>
		/// Removes the coordinates collection at a specified index from the <see cref="Polyline"/>.
		/// </summary>
		/// <param name="partIndex">The zero-based index of the part to remove.</param>
		/// <exception cref="ArgumentOutOfRangeException">
		///	<paramref name="partIndex"/> is less than zero or is greater than <see cref="Polyline.PartCount"/> minus one.
		/// </exception>
		public void RemovePartAt(int partIndex)
		{
			Parts.RemoveAt(partIndex);
			if (CurrentPartIndex >= Parts.Count)
			{
				CurrentPartIndex = Parts.Count - 1;
			}
		}

		/// <summary>
		/// Adds a coordinate to the end of the polyline.
		/// </summary>
		///
		/// <param name="coordinate">The <see cref="Coordinate"/> added to the end of the polyline.</param>
		/// <remarks>
		/// <para>
		/// The <see cref="Polyline.AddCoordinate"/> method adds the source coordinate to the end of the
		/// <see cref="PartCount"/>. If the
		/// polyline is currently empty, the polyline is initialized and the new coordinate becomes the first coordinate.
		/// </para>
		/// <para>If the <see cref="Geometry.CurrentPartIndex"/> is negative one, a new part is added to the <see cref="Parts"/> collection.
		/// The new part collection stores the new Coordinate.</para>
		/// <para>
		/// The <see cref="Geometry.CurrentPartIndex"/> points to the new polyline coordinate when the polyline was empty;
		/// otherwise the index point to the last polyline coordinate.
		/// </para>
		/// </remarks>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="coordinate"/> is <lang cref="null"/>.
		///</exception>
		/// <seealso cref="InsertCoordinate"/>
		/// <seealso cref="InsertCoordinateAfter"/>.
		[SuppressMessage("Microsoft.Usage", "CA1806:DoNotIgnoreMethodResults", MessageId = "ESRI.ArcGIS.Mobile.Shared.Geometries.GeomSDC.SdcTopoGeometry.AppendCoords(System.IntPtr,System.Double,System.Double)")]
		public override void AddCoordinate(Coordinate coordinate)
		{
			// With no current part, a new empty part is created and made current first. Events are
			// off during the edit so that exactly one CoordinateAdded notification, with a count
			// of 1, is raised at the end. RaiseEvents is restored before OnGeometryChanged is
			// called directly.
			if (coordinate == null)
			{
				throw new ArgumentNullException("coordinate");
			}
			RaiseEvents = false;
			if (CurrentPartIndex < 0)
			{
				Parts.Add(new CoordinateCollection());
				CurrentPartIndex = Parts.Count - 1;
			}
			CurrentPart.Add(coordinate);
			CurrentCoordinateIndex = CurrentPart.Count - 1;
			RaiseEvents = true;
			GeometryChangedEventArgs e = new GeometryChangedEventArgs(GeometryChangedType.CoordinateAdded, CurrentPartIndex, -1, CurrentCoordinateIndex, -1, 1);
			OnGeometryChanged(e);
		}

		/// <summary>
		/// Adds the specified coordinates to the end of the polyline.
		/// </summary>
		///
		/// <param name="coordinates">The <see cref="CoordinateCollection"/> added to the end of the polyline.</param>
		/// <remarks>
		/// <para>
		/// The <see cref="Polyline.AddCoordinate"/> method adds the source coordinate to the end of the
		/// <see cref="PartCount"/>. If the
		/// polyline is currently empty, the polyline is initialized and the new coordinate becomes the first coordinate.
		/// </para>
		/// <para>If the <see cref="Geometry.CurrentPartIndex"/> is negative one, a new part is added to the <see cref="Parts"/> collection.
		/// The new part collection stores the new Coordinate.</para>
		/// <para>
		/// The <see cref="Geometry.CurrentPartIndex"/> points to the polyline coordinate added when the polyline was empty;
		/// otherwise the index point to the last polyline coordinate.
		/// </para>
		/// </remarks>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="coordinate"/> is <lang cref="null"/>.
		///</exception>
		/// <seealso cref="InsertCoordinate"/>
		/// <seealso cref="InsertCoordinateAfter"/>.
		[SuppressMessage("Microsoft.Usage", "CA1806:DoNotIgnoreMethodResults", MessageId = "ESRI.ArcGIS.Mobile.Shared.Geometries.GeomSDC.SdcTopoGeometry.AppendCoords(System.IntPtr,System.Double,System.Double)")]
		public override void AddCoordinates(CoordinateCollection coordinates)
		{
			// An empty collection returns without any change or notification. With no current
			// part, the coordinates form a new part and the reported start index stays 0.
			// Otherwise they are appended, and the start index is the old count. For example,
			// appending 3 coordinates to a part of 4 reports start 4 and count 3, and leaves
			// CurrentCoordinateIndex at 6.
			if (coordinates == null)
			{
				throw new ArgumentNullException("coordinates");
			}
			if (coordinates.Count == 0)
			{
				return;
			}
			RaiseEvents = false;
			int oldCurrentCoordinateIndex = 0;
			if (CurrentPartIndex < 0)
			{
				Parts.Add(new CoordinateCollection(coordinates));
				CurrentPartIndex = Parts.Count - 1;
			}
			else
			{
				oldCurrentCoordinateIndex = CurrentPart.Count;
				CurrentPart.AddRange(coordinates);
			}
			CurrentCoordinateIndex = CurrentPart.Count - 1;
			RaiseEvents = true;
			GeometryChangedEventArgs e = new GeometryChangedEventArgs(GeometryChangedType.RangeCoordinatesAdded, CurrentPartIndex, -1, oldCurrentCoordinateIndex, -1, coordinates.Count);
			OnGeometryChanged(e);
		}

		/// <summary>
		/// Inserts a coordinate into the polyline at the current coordinate index.
		/// </summary>
		///
		/// <param name="coordinate">The <see cref="Coordinate"/> to insert.</param>
		/// <remarks>
		/// If the polyline is empty, the method calls <see cref="Polyline.AddCoordinate"/>. If
		/// <see cref="Geometry.CurrentCoordinateIndex"/> has a negative value, the method inserts
		/// the new coordinate at the end of the collection. Otherwise the new coordinate is inserted before
		/// the coordinate at the <see cref="Geometry.CurrentCoordinateIndex"/>. The
		/// <see cref="Geometry.CurrentCoordinateIndex"/> remains unchanged.
		/// <exception cref="ArgumentNullException">
		///		<paramref name="coordinate"/> is <lang cref="null"/>.
		///</exception>
		/// </remarks>
		/// <seealso cref="Polyline.AddCoordinate"/>
		/// <seealso cref="Polyline.InsertCoordinatesAfter"/>
		public override void InsertCoordinate(Coordinate coordinate)
		{
			// Falls back to AddCoordinate when there is no current part, the part is empty, or no
			// coordinate is current. Otherwise the new coordinate goes before the current one and
			// the index stays the same, so it now points at the new coordinate. For example,
			// inserting at index 2 moves the old coordinate 2 to index 3.
			if (coordinate == null)
			{
				throw new ArgumentNullException("coordinate");
			}
			if (CurrentPartIndex < 0 || CurrentPart.Count == 0 || this.CurrentCoordinateIndex < 0)
			{
				AddCoordinate(coordinate);
				return;
			}
			CurrentPart.Insert(CurrentCoordinateIndex, coordinate);
		}

		/// <summary>
		/// Inserts a coordinate into the polyline at the current coordinate index.
		/// </summary>
		///
		/// <param name="coordinates">The <see cref="CoordinateCollection"/> to insert.</param>
		/// <remarks>
		/// If the polyline is empty, the method calls <see cref="Polyline.AddCoordinates"/>. If
		/// <see cref="Geometry.CurrentCoordinateIndex"/> has a negative value, the method inserts
		/// the new </see>CoordinateCollection at the end of the collection. Otherwise the new coordinates are inserted before
		/// the coordinate at the <see cref="Geometry.CurrentCoordinateIndex"/>. The
		/// <see cref="Geometry.CurrentCoordinateIndex"/> remains unchanged.
		/// <exception cref="ArgumentNullException">
		///		<paramref name="coordinates"/> is <lang cref="null"/>.
		///</exception>
		/// </remarks>
		/// <seealso cref="Polyline.AddCoordinates"/>
		/// <seealso cref="Polyline.InsertCoordinatesAfter"/>
		public override void InsertCoordinates(CoordinateCollection coordinates)
		{
			if (coordinates == null)
			{
				throw new ArgumentNullException("coordinates");
			}
			if (coordinates.Count == 0)
			{
				return;
			}
			// Unlike InsertCoordinate, this also appends when the current coordinate is the last
			// one, so the range lands after it rather than before it.
			if (CurrentPartIndex < 0 || CurrentPart.Count == 0 || this.CurrentCoordinateIndex < 0 || CurrentCoordinateIndex == CurrentPart.Count - 1)
			{
				AddCoordinates(coordinates);
				return;
			}
			CurrentPart.InsertRange(CurrentCoordinateIndex, coordinates);
		}

		/// <summary>
		/// Inserts a coordinate into the polyline after the current coordinate index.
		/// </summary>
		///
		/// <param name="coordinate">The <see cref="Coordinate"/> to insert.</param>
		/// <remarks>
		/// If the polyline is empty, the method calls <see cref="Polyline.AddCoordinate"/>. If
		/// <see cref="Geometry.CurrentCoordinateIndex"/> has a negative value, the method inserts
		/// the new coordinate at the end of the collection. Otherwise the new coordinate is inserted after
		/// the coordinate at the <see cref="Geometry.CurrentCoordinateIndex"/>. The
		/// <see cref="Geometry.CurrentCoordinateIndex"/> is incremented by 1 after inserting the coordinate.
		/// <exception cref="ArgumentNullException">
		///		<paramref name="coordinate"/> is <lang cref="null"/>.
		///</exception>
		/// </remarks>
		/// <seealso cref="Polyline.AddCoordinates"/>
		/// <seealso cref="Polyline.InsertCoordinates"/>
		public override void InsertCoordinateAfter(Coordinate coordinate)
		{
			if (coordinate == null)
			{
				throw new ArgumentNullException("coordinate");
			}
			// The index ends on the inserted coordinate. For example, with index 1 in a part of 5,
			// the coordinate goes to index 2 and the index becomes 2. When the current coordinate
			// is the last one, AddCoordinate appends it and moves the index to the new last
			// coordinate.
			if (CurrentPartIndex < 0 || CurrentPart.Count == 0 || this.CurrentCoordinateIndex < 0 || CurrentCoordinateIndex == CurrentPart.Count - 1)
			{
				AddCoordinate(coordinate);
				return;
			}
			CurrentPart.Insert(CurrentCoordinateIndex + 1, coordinate);
			CurrentCoordinateIndex++;
		}

		/// <summary>
		/// Inserts the specified coordinates into the polyline after the current coordinate index.
		/// </summary>
		///
		/// <param name="coordinates">The <see cref="CoordinateCollection"/> to insert.</param>
		/// <remarks>
		/// If the polyline is empty, the method calls <see cref="Polyline.AddCoordinate"/>. If
		/// <see cref="Geometry.CurrentCoordinateIndex"/> has a negative value, the method inserts
		/// the new coordinate at the end of the collection. Otherwise the new coordinate is inserted after
		/// the coordinate at the <see cref="Geometry.CurrentCoordinateIndex"/>. The
		/// <see cref="Geometry.CurrentCoordinateIndex"/> is incremented by 1 after inserting the coordinate.
		/// <exception cref="ArgumentNullException">
		///		<paramref name="coordinates"/> is <lang cref="null"/>.
		///</exception>
		/// </remarks>
		/// <seealso cref="Polyline.AddCoordinates"/>
		/// <seealso cref="Polyline.InsertCoordinates"/>
		public override void InsertCoordinatesAfter(CoordinateCollection coordinates)
		{
			if (coordinates == null)
			{
				throw new ArgumentNullException("coordinates");
			}
			if (coordinates.Count == 0)
			{
				return;
			}
			if (CurrentPartIndex < 0 || CurrentPart.Count == 0 || this.CurrentCoordinateIndex < 0 || CurrentCoordinateIndex == CurrentPart.Count - 1)
			{
				AddCoordinates(coordinates);
				return;
			}
			// Advancing by the inserted count leaves the index on the last inserted coordinate.
			// For example, with index 1 and 3 coordinates, they fill indexes 2 to 4 and the index
			// becomes 4.
			CurrentPart.InsertRange(CurrentCoordinateIndex + 1, coordinates);
			CurrentCoordinateIndex += coordinates.Count;
		}

		[SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods", MessageId = "0", Justification = "The coordinates cannot be null.")]
		public IList<Polyline> Cut(Polyline cutterPolyline)
		{
			// Both geometries are converted to native form first, and an empty one on either side
			// throws ArgumentException before the cut runs.
			var nativePolyline = (aldeVio.Polyline)((IGeometry)cutterPolyline).ConvertGeometry();
			var nativeGeometry = ((IGeometry)this).ConvertGeometry();

			if (nativePolyline.IsEmpty() || nativeGeometry.IsEmpty())
			{
				throw new ArgumentException("Empty Geometry");
			}

			OperatorCut cutOperator = (OperatorCut)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Cut);

			GeometryCursor outputGeometCursor = cutOperator.Execute(true, nativeGeometry, nativePolyline, null, null);

			CoordinateCollection coordinates = new CoordinateCollection();
			IList<Polyline> cutResultPolylines = new List<Polyline>();

			// The cursor is read until Next returns something that is not a native polyline. Each
			// result becomes a separate Polyline, and each of its paths becomes one part.
			while (true)
			{
				aldeVio.Polyline nativePolylinePart = outputGeometCursor.Next() as aldeVio.Polyline;

				if (nativePolylinePart == null)
				{
					break;
				}
				Polyline resultPoliylinePart = new Polyline();
				for (int pathIndex = 0, pathCount = nativePolylinePart.GetPathCount(); pathIndex < pathCount; pathIndex++)
				{
					coordinates.Clear();
					for (int ptIndex = nativePolylinePart.GetPathStart(pathIndex), pathEnd = nativePolylinePart.GetPathEnd(pathIndex); ptIndex < pathEnd; ptIndex++)
					{
						aldeVio.Point2D nativePoint = nativePolylinePart.GetXY(ptIndex);
						coordinates.Add(new Coordinate(nativePoint.x, nativePoint.y));
					}
					resultPoliylinePart.AddPart(coordinates);
				}
				cutResultPolylines.Add(resultPoliylinePart);
			}

			return cutResultPolylines;
		}

		/// <summary>
		/// Will calculate the union of Polylines
		/// </summary>
		/// <exception cref="ArgumentNullException">If overlay is null</exception>
		/// <exception cref="ObjectDisposedException">If any geometry was previously disposed.</exception>
		/// <exception cref="ArgumentException">If overlay is empty.</exception>
		/// <param name="polylines">A Geometry to union</param>
		/// <returns>A Geometry representing the union of both Geometries.</returns>
		[SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods", MessageId = "0", Justification = "Does not apply to this class.")]
		public Polyline Union(IList<Polyline> polylines)
		{
			// This polyline is added after all the listed ones, so an empty list unions this
			// polyline alone.
			var nativeGeometries = new List<aldeVio.Geometry>();
			int i;
			for (i = 0; i < polylines.Count; i++)
			{
				nativeGeometries.Add(((IGeometry)polylines[i]).ConvertGeometry());
			}
			nativeGeometries.Add(((IGeometry)this).ConvertGeometry());

			var unionOperator = (OperatorUnion)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Union);

			GeometryCursor cursor = unionOperator.Execute(nativeGeometries, null, null);
			aldeVio.Polyline poly = cursor.Next() as aldeVio.Polyline;
			// Only the first cursor result is used. A missing or empty result throws
			// InvalidOperationException rather than returning an empty polyline.
			if (poly == null || poly.IsEmpty())
			{
				throw new InvalidOperationException("Operation returned an invalid Geometry");
			}
			int pathCount = poly.GetPathCount();
			Polyline resultPolylines = new Polyline();
			CoordinateCollection coords = new CoordinateCollection();
			// Each path of the union result becomes one part of the returned polyline.
			for (int pathIndex = 0; pathIndex < pathCount; pathIndex++)
			{
				coords.Clear();
				for (int ptIndex = poly.GetPathStart(pathIndex); ptIndex < poly.GetPathEnd(pathIndex); ptIndex++)
				{
					aldeVio.Point2D point = poly.GetXY(ptIndex);
					coords.Add(new Coordinate(point.x, point.y));
				}
				resultPolylines.AddPart(coords);
			}
			return resultPolylines;
		}
	}
}
