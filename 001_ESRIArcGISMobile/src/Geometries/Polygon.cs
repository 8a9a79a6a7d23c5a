/*
 * Models an area geometry as a list of parts, where each part is a CoordinateCollection that
 * MakeRing closes so its first and last coordinates match. Constructors and the add and insert
 * methods all pass through AddCoordinateCollection or InsertCoordinateCollection, which close the
 * ring before storing it in Parts. Geometry-changed notifications flow into OnGeometryChanged,
 * which repairs the closing coordinate and clears the cached area and perimeter. Area, perimeter,
 * label point, cut, union, simplify, difference and ESRI shape import/export convert the polygon
 * to aldeVio geometry, run an operator from OperatorFactoryLocal, and copy each resulting path
 * back into new parts.
 */
namespace ESRI.ArcGIS.Mobile.Geometries
{
  using System;
  using System.Collections;
  using System.Collections.Generic;
  using System.Data.SqlTypes;
  using System.Drawing;
  using System.IO;
  using System.Linq;
  using System.Xml.Schema;
  using System.Xml.Serialization;
  using ESRI.ArcGIS.Mobile;
  using ESRI.ArcGIS.Mobile.Properties;

  public sealed class Polygon : Geometry
  {
    /// <summary>
    /// Cached results for Area and Perimeter, where -1 means not yet computed; OnGeometryChanged
    /// resets both to -1 after every change, and the getters compute and store them on the next
    /// read.
    /// </summary>
    private double _area = -1;
    private double _perimeter = -1;

    public Polygon()
        : base(true)
    { }

    /// <summary>
    /// RaiseEvents stays off while the shell is added and the current part index is pinned, then is
    /// switched back on at the end.
    /// </summary>
    public Polygon(CoordinateCollection shell)
      : this()
    {
      RaiseEvents = false;
      AddShell(shell);

      // To be consistent with GeometryCollection and CoordinateCollections indices
      // when a Part/Shell is added to a polygon the CurrentPartIndex is set to 0
      CurrentPartIndex = 0;
      RaiseEvents = true;
    }

    /// <summary>
    /// partCounts gives the number of coordinates in each part, and xyValues holds interleaved x,y
    /// doubles, so a part of n coordinates spans 2n doubles. For example, counts {4,5} give the
    /// first part doubles 0..7 and the second part doubles 8..17. GetPartCounts produces counts in
    /// this same per-part order.
    /// </summary>
    internal Polygon(
      int[] partCounts,
      double[] xyValues)
      : this()
    {
      RaiseEvents = false;
      int offset = 0;
      foreach (int partCount in partCounts)
      {
        int length = partCount << 1; // * 2;
        AddCoordinateCollection(
          new CoordinateCollection(xyValues, offset, length));
        offset += length;
      }
      RaiseEvents = true;
    }

    /// <summary>
    /// Each part is closed by AddCoordinateCollection, but unlike AddShell and AddHole no shell or
    /// hole role is set on it here.
    /// </summary>
    public Polygon(
      IEnumerable<CoordinateCollection> parts)
      : this()
    {
      RaiseEvents = false;
      foreach (CoordinateCollection part in parts)
      {
        AddCoordinateCollection(part);
      }
      RaiseEvents = true;
    }

    /// <summary>
    /// Keeps every affected part closed after an edit, then clears the cached measures and forwards
    /// the event to the base class.
    /// </summary>
    protected override void OnGeometryChanged(
      GeometryChangedEventArgs e)
    {
      try
      {
        CoordinateCollection part;

        switch (e.GeometryChangedType)
        {
          // Any change that may leave the part open is handled by re-closing the part named in the
          // event.
          case GeometryChangedType.PartAdded:
          case GeometryChangedType.PartReset:
          case GeometryChangedType.PartReversed:
          case GeometryChangedType.RangeCoordinatesAdded:
          case GeometryChangedType.CoordinateAdded:
          case GeometryChangedType.RangeCoordinatesRemoved: 
            {
              part = Parts[e.NewPartIndex];
              part.MakeRing();
              break;
            }
          // Three delete cases need repair. Deleting vertex 0 leaves the old closing copy at the
          // end, so that copy is dropped too. Deleting the old closing vertex, whose index now
          // equals Count, leaves a stale first vertex, so that vertex is dropped. Deleting vertex
          // 1 when only two coordinates remain, e.g. A B A to A A, trims the part to a single A.
          case GeometryChangedType.CoordinateDeleted: 
            {
              part = Parts[e.NewPartIndex];
              if ((e.NewVertexIndex == 0) &&
                 (part.LastIndex >= 0))
              {
                // This can happen because, the first and last coordinates are always
                // the same, so when you delete the first coordinate the last one shold be deleted also
                part.RaiseListChangedEvents = false;
                part.RemoveAt(part.LastIndex);
                part.RaiseListChangedEvents = true;
                // Re-closing is skipped when two or fewer coordinates remain. For example, A B C D
                // A with vertex 0 deleted becomes B C D A, then B C D, which has three coordinates
                // and so is re-closed.
                if (part.Count > 2) 
                {
                  part.MakeRing();
                }
              }
              else if ((e.NewVertexIndex == part.LastIndex + 1) &&
                      (part.Count > 0)) 
              {
                part.RaiseListChangedEvents = false;
                part.RemoveAt(0);
                part.RaiseListChangedEvents = true;
                part.MakeRing();
              }
              else if ((e.NewVertexIndex == 1) &&
                      (part.LastIndex == 1)) 
              {
                part.RaiseListChangedEvents = false;
                part.RemoveAt(part.LastIndex);
                part.RaiseListChangedEvents = true;
              }
              break;
            }
          // Editing either end of a closed ring copies the new value to the other end. An edit
          // anywhere else only needs the ring re-closed.
          case GeometryChangedType.CoordinateChanged: 
            {
              part = Parts[e.NewPartIndex];
              if (e.NewVertexIndex == 0) 
              {
                // This can happen because, the first and last coordinates are always
                // the same, so when you change the first coordinate the last one shold be changed also
                part.RaiseListChangedEvents = false;
                part[part.LastIndex] = part[0];
                part.RaiseListChangedEvents = true;
              }
              else if (e.NewVertexIndex == part.LastIndex) 
              {
                part.RaiseListChangedEvents = false;
                part[0] = part[part.LastIndex];
                part.RaiseListChangedEvents = true;
              }
              else 
              {
                part.MakeRing();
              }
              break;
            }
        }
      }
      finally
      {
        _area = -1;
        _perimeter = -1;
        base.OnGeometryChanged(e);
      }
    }

    public override GeometryType GeometryType
    {
      get
      {
        return GeometryType.Polygon;
      }
    }

    internal override ShapeType ESRIShapeType
    {
      get
      {
        return ShapeType.Polygon;
      }
    }

    public override string ToString()
    {
      return Resources.GeometryType_Polygon;
    }

    public override bool IsEmpty
    {
      get
      {
        return (Parts.Count < 1);
      }
    }

    /// <summary>
    /// Beyond the base checks, there must be at least one part, and each part must have Count and
    /// SafeCount of at least 4, the smallest closed ring being three distinct points plus the
    /// repeated first.
    /// </summary>
    public override bool IsValid
    {
      get
      {
        if (!base.IsValid)
        {
          return false;
        }

        if (Parts.Count < 1)
        {
          return false;
        }

        foreach (CoordinateCollection part in Parts)
        {
          if ((part.Count < 4) || 
             (part.SafeCount < 4))
          {
            return false;
          }
        }

        return true;
      }
    }

    /// <summary>
    /// Returns early when the polygon is not already valid. It then promotes a lone part to a
    /// shell, strips duplicate coordinates, and drops parts left with fewer than 3 coordinates.
    /// Finally it reports false if no shell remains, and otherwise re-checks IsValid.
    /// </summary>
    public override bool Validate()
    {
      if (!IsValid)
      {
        return false;
      }
      // If we don't have any shells, make the single part a shell
      if (Shells.Count < 1)
      {
        if (Parts.Count == 1)
        {
          Parts[0].MakeShell();
        }
      }

      // Walks backwards so that RemoveAt does not shift the indices of parts still to be visited.
      for (int i = Parts.Count - 1; i >= 0; i--)
      { 
        // Remove duplicated coordinates
        Parts[i].RemoveDuplicatedCoordinates();
        // If a part has less than 3 points we can't draw it, so delete it
        if (Parts[i].Count < 3)
          Parts.RemoveAt(i);
      }

      // If now we dont have any shell, the polygon has no area
      if (Shells.Count < 1)
      {
        return false;
      }

      return IsValid;
    }

    /// <summary>
    /// The total includes each ring's repeated closing coordinate, and it sizes the flat array
    /// built by GetCoordinates.
    /// </summary>
    private int CoordinateCount
    {
      get
      {
        int result = 0;
        foreach (CoordinateCollection part in Parts)
        {
          result += part.Count;
        }
        return result;
      }
    }

    internal override int[] GetPartCounts()
    {
      int[] counts = new int[PartCount];
      int z = 0;
      foreach (CoordinateCollection part in Parts)
      {
        counts[z++] = part.Count;
      }
      return counts;
    }

    /// <summary>
    /// Concatenates every part's coordinates in part order. Only Count entries are copied from each
    /// part's Items, and GetPartCounts gives the boundaries between parts.
    /// </summary>
    internal Coordinate[] GetCoordinates()
    {
      Coordinate[] coordinates = new Coordinate[CoordinateCount];
      int offset = 0;
      foreach (CoordinateCollection part in Parts)
      {
        Array.Copy(part.Items, 0, coordinates, offset, part.Count);
        offset += part.Count;
      }
      return coordinates;
    }

    /// <summary>
    /// Expects the reader's BaseStream to be a MemoryStream. ToArray returns the whole stream
    /// regardless of its position. Each path spans indices [GetPathStart, GetPathEnd) and is added
    /// as a part, which AddPart closes.
    /// </summary>
    protected override void ImportFromEsriShape(BinaryReader br)
    {
      aldeVio.ByteBuffer byteBuffer =  new aldeVio.ByteBuffer((br.BaseStream as MemoryStream).ToArray());
      aldeVio.OperatorImportFromESRIShape importOperator = (aldeVio.OperatorImportFromESRIShape)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.ImportFromESRIShape);
      aldeVio.Geometry geom = importOperator.Execute(0, aldeVio.Geometry.GeometryType.Polygon, byteBuffer, null);
      RaiseEvents = false;
      try
      {
        CoordinateCollection coordinateCollection = new CoordinateCollection();
        aldeVio.Polygon poly = geom as aldeVio.Polygon;
        int pathCount = poly.GetPathCount();
        for (int j = 0; j < pathCount; j++)
        {
          int pathstart = poly.GetPathStart(j);
          int pathend = poly.GetPathEnd(j);
          for (int i = pathstart; i < pathend; i++)
          {
            aldeVio.Point2D mapPt = poly.GetXY(i);
            coordinateCollection.Add(new Coordinate(mapPt.x, mapPt.y));
          }
          AddPart(coordinateCollection);
          coordinateCollection.Clear();
        }
      }
      finally
      {
        RaiseEvents = true;
      }
    }

    /// <summary>
    /// Converts the polygon, runs the export operator, and copies the resulting buffer byte by byte
    /// into an array of its Size() before disposing the buffer.
    /// </summary>
    public override byte[] ExportToEsriShape()
    {
      aldeVio.Geometry esrigeometry = ((IGeometry)this).ConvertGeometry();
      aldeVio.OperatorExportToESRIShape oEsriShape = (aldeVio.OperatorExportToESRIShape)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.ExportToESRIShape);
      aldeVio.ByteBuffer esriShapeBuffer = oEsriShape.Execute(0, esrigeometry, null);
      byte[] buffer = new byte[esriShapeBuffer.Size()];
      for (int j = 0; j < buffer.Length; j++)
      {
        buffer.SetValue(esriShapeBuffer.ReadByte(j), j);
      }
      esriShapeBuffer.Dispose();
      return buffer;      
    }

    public override GeometryDimension Dimension
    {
      get { return GeometryDimension.Area; }
    }

    public override GeometryDimension BoundaryDimension
    {
      get { return GeometryDimension.Line; }
    }

    /// <summary>
    /// Shells and holes come from the PartCollection behind Parts, and Holes is indexed by shell
    /// index with a list of holes per shell.
    /// </summary>
    private List<CoordinateCollection> Shells
    {
      get
      {
        return ((PartCollection)Parts).Shells;
      }
    }

    private List<List<CoordinateCollection>> Holes
    {
      get
      {
        return ((PartCollection)Parts).Holes;
      }
    }

    public int ShellCount
    {
      get
      {
        return Shells.Count;
      }
    }

    public CoordinateCollection GetShell(
      int shellIndex)
    {
      return Shells[shellIndex];
    }

    public CoordinateCollection[] GetShells()
    {
      CoordinateCollection[] shells = new CoordinateCollection[Shells.Count];
      for (int i = 0, count = Shells.Count; i < count; i++)
      {
        shells[i] = Shells[i];
      }
      return shells;
    }

    /// <summary>
    /// Returns a new array holding the holes of the shell at shellIndex.
    /// </summary>
    public CoordinateCollection[] GetHoles(
      int shellIndex)
    {
      CoordinateCollection[] holes =
        new CoordinateCollection[Holes[shellIndex].Count];

      for (int i = 0, count = Holes[shellIndex].Count; i < count; i++)
      {
        holes[i] = Holes[shellIndex][i];
      }
      return holes;
    }

    /// <summary>
    /// Returns null rather than an empty array when part is not found among the shells.
    /// </summary>
    public CoordinateCollection[] GetHoles(
      CoordinateCollection part)
    {
      int partIndex = Shells.IndexOf(part);
      if (partIndex < 0)
      {
        return null;
      }
      return GetHoles(partIndex);
    }

    /// <summary>
    /// The hole is located through the per-shell Holes list and then removed from Parts by object.
    /// </summary>
    public void RemoveHolesAt(
      int shellIndex, 
      int holeIndex)
    {
      CoordinateCollection hole = Holes[shellIndex][holeIndex];

      Parts.Remove(hole);
    }

    /// <summary>
    /// The holes are gathered while shellIndex still points at this shell, then removed first, and
    /// the shell itself is removed last.
    /// </summary>
    public void RemoveShellAt(
      int shellIndex)
    {
      CoordinateCollection shell = Shells[shellIndex];
      CoordinateCollection[] holes = GetHoles(shellIndex);
      for (int i = 0; i < holes.Length; i++)
      {
        Parts.Remove(holes[i]);
      }
      Parts.Remove(shell);
    }

    /// <summary>
    /// Marks the collection as a shell before it is closed and stored.
    /// </summary>
    public void AddShell(
      CoordinateCollection shell)
    {
      if (shell == null)
      {
        throw new ArgumentNullException("shell");
      }

      shell.MakeShell();
      AddCoordinateCollection(shell);
    }

    /// <summary>
    /// Marks the collection as a hole before it is closed and stored.
    /// </summary>
    public void AddHole(
      CoordinateCollection hole)
    {
      if (hole == null)
      {
        throw new ArgumentNullException("hole");
      }

      hole.MakeHole();
      AddCoordinateCollection(hole);
    }

    /// <summary>
    /// Math.Abs keeps the result non-negative. A true area of 0 still counts as cached, since only
    /// negative values trigger a recompute.
    /// </summary>
    public double Area
    {
      get
      {
        if (_area < 0)
        {
          var polygon = (aldeVio.Polygon)((IGeometry)this).ConvertGeometry();

          _area = Math.Abs(polygon.CalculateArea2D());
        }

        return _area;
      }
    }

    public double Perimeter
    {
      get
      {
        if (_perimeter < 0)
        {
          var polygon = (aldeVio.Polygon)((IGeometry)this).ConvertGeometry();

          _perimeter = polygon.CalculateLength2D();
        }

        return _perimeter;
      }
    }

    /// <summary>
    /// Matches by content without regard to part order. Both polygons need the same number of
    /// parts, and each part of this must match some part of other with the same count that is
    /// EquivalentTo it.
    /// </summary>
    public override bool EquivalentTo(
      IGeometry other)
    {
      if (other == null)
      { 
        return false; 
      }
      Polygon polygonOther = other as Polygon;
      if (polygonOther == null)
      {
        return false;
      }

      int partCountThis = this.Parts.Count;
      int partCountOther = polygonOther.Parts.Count;
      if (partCountThis != partCountOther)
      {
        return false;
      }
      for (int i = 0; i < partCountThis; i++)
      {
        CoordinateCollection partThis = GetPart(i);
        bool found = false;
        for (int j = 0; j < partCountOther; j++)
        {
          CoordinateCollection partOther = polygonOther.GetPart(j);
          if ((partThis.Count == partOther.Count) &&
             (partThis.EquivalentTo(partOther)))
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
    /// Clones each part into a fresh polygon, with events off while it is built and restored in
    /// finally.
    /// </summary>
    public override IGeometry Clone()
    {
      Polygon polygon = new Polygon();
      polygon.RaiseEvents = false;
      try
      {
        foreach (CoordinateCollection part in Parts)
        {
          polygon.AddCoordinateCollection(part.Clone());
        }
      }
      finally
      {
        polygon.RaiseEvents = true;
      }
      return polygon;
    }

    public override void Clear()
    { 
       Parts.Clear();  
    }

    public int PartCount
    {
      get
      {
        return Parts.Count;
      }
    }

    public CoordinateCollection GetPart(
      int partIndex)
    {
      return Parts[partIndex];
    }

    /// <summary>
    /// Unlike AddPart, insertion enforces a minimum size and leaves CurrentPartIndex unchanged.
    /// </summary>
    public void InsertPart(
      int partIndex,
      CoordinateCollection part)
    {
      if (part == null)
      {
        throw new ArgumentNullException("part");
      }

      InsertCoordinateCollection(partIndex, part);
    }

    private void InsertCoordinateCollection(
      int partIndex,
      CoordinateCollection part)
    {
      if (part == null)
      {
        throw new ArgumentNullException("part");
      }

      // The check runs after closing, so three distinct coordinates pass once MakeRing has brought
      // the part to four.
      part.MakeRing();
      int partCoordinateCount = part.Count;
      if (partCoordinateCount < 4)
      {
        throw new ArgumentException(
          Resources.
            ArgumentException_InvalidPolygonNumberCoordinates,
          "part");
      }

      Parts.Insert(partIndex, part);
    }

    public void AddPart(
      CoordinateCollection part)
    {
      if (part == null)
      {
        throw new ArgumentNullException("part");
      }

      AddCoordinateCollection(part);
    }

    /// <summary>
    /// No minimum size is enforced on this path, so short parts can exist until Validate drops
    /// them.
    /// </summary>
    private void AddCoordinateCollection(
      CoordinateCollection part)
    {
      if (part == null)
      {
        throw new ArgumentNullException("part");
      }
      part.MakeRing();
      Parts.Add(part);
      // Moves the current part forward by one, so when the current part was the last one, the
      // newly appended part becomes current.
      CurrentPartIndex += 1;
    }

    /// <summary>
    /// Clamps the current part index to the new last part, which gives -1 once every part is
    /// removed.
    /// </summary>
    public void RemovePartAt(
      int partIndex)
    {
      Parts.RemoveAt(partIndex);
      if (CurrentPartIndex >= Parts.Count)
      {
        CurrentPartIndex = Parts.Count - 1;
      }
    }

    /// <summary>
    /// Creates an empty part when none is current. In a closed ring the coordinate goes in front of
    /// the closing copy, e.g. A B C A plus D gives A B C D A with the current index at 3, which is
    /// Count-2. A single CoordinateAdded notification is then sent by hand so OnGeometryChanged
    /// re-closes the part.
    /// </summary>
    public override void AddCoordinate(
      Coordinate coordinate)
    {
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
      
      if (CurrentPart.IsARing)
      {
        CurrentPart.Insert(CurrentPart.Count - 1, coordinate);
        CurrentCoordinateIndex = CurrentPart.Count - 2;
      }
      else
      {
        CurrentPart.Add(coordinate);
        CurrentCoordinateIndex = CurrentPart.Count - 1;
      }
      RaiseEvents = true;
      GeometryChangedEventArgs e = 
        new GeometryChangedEventArgs(
          GeometryChangedType.CoordinateAdded,
          CurrentPartIndex,
          -1,
          CurrentCoordinateIndex,
          -1,
          1);
      OnGeometryChanged(e);
    }

    /// <summary>
    /// An empty input returns without raising any notification. With no current part, the passed
    /// collection object itself becomes the new part, and firstNewIndex stays 0. Otherwise the
    /// coordinates are appended to the end of the current part, and the RangeCoordinatesAdded
    /// notification makes OnGeometryChanged re-close that part.
    /// </summary>
    public override void AddCoordinates(
      CoordinateCollection coordinates)
    {
      if (coordinates == null)
      {
        throw new ArgumentNullException("coordinates");
      }

      if (coordinates.Count == 0)
      {
        return;
      }

      int firstNewIndex = 0;
      RaiseEvents = false;            
      if (CurrentPartIndex < 0)
      {
        Parts.Add(coordinates);
        CurrentPartIndex = Parts.Count - 1;
      }
      else
      {
        firstNewIndex = CurrentPart.Count;
        CurrentPart.AddRange(coordinates);
      }
      CurrentCoordinateIndex = CurrentPart.Count - 1;
      RaiseEvents = true;
      GeometryChangedEventArgs e =
        new GeometryChangedEventArgs(
          GeometryChangedType.RangeCoordinatesAdded,
          CurrentPartIndex,
          -1,
          firstNewIndex,
          -1,
          coordinates.Count);
      OnGeometryChanged(e);
    }

    /// <summary>
    /// Falls back to AddCoordinate when there is no current part or it has fewer than two
    /// coordinates. Otherwise the coordinate is inserted before the current vertex.
    /// </summary>
    public override void InsertCoordinate(
      Coordinate coordinate)
    {
      if (coordinate == null)
      {
        throw new ArgumentNullException("coordinate");
      }
      if ((CurrentPartIndex < 0) ||
         (CurrentPart.Count < 2))
      {
        AddCoordinate(coordinate);
        return;
      }

      // The assignment goes through the setter below, which moves Count-1 back to Count-2 for
      // parts of more than two coordinates. For example, in A B C A the target becomes 2 and the
      // coordinate lands in front of C.
      if (CurrentCoordinateIndex <= 0)
      {
        CurrentCoordinateIndex = CurrentPart.Count - 1;
      }
      CurrentPart.Insert(CurrentCoordinateIndex, coordinate);
    }

    /// <summary>
    /// Follows the same fallback and index rules as InsertCoordinate, but inserts the whole range
    /// before the current vertex.
    /// </summary>
    public override void InsertCoordinates(
      CoordinateCollection coordinates)
    {
      if (coordinates == null)
      {
        throw new ArgumentNullException("coordinates");
      }

      if (coordinates.Count == 0)
      {
        return;
      }

      if ((CurrentPartIndex < 0) ||
         (CurrentPart.Count < 2))
      {
        AddCoordinates(coordinates);
        return;
      }

      if (CurrentCoordinateIndex <= 0)
      {
        CurrentCoordinateIndex = CurrentPart.Count - 1;
      }
      CurrentPart.InsertRange(CurrentCoordinateIndex, coordinates);
    }

    /// <summary>
    /// Inserts after the current vertex and then makes the new coordinate current. For example, in
    /// A B C A with index ≤0 the target becomes 2, giving A B C X A with the current index at 3.
    /// </summary>
    public override void InsertCoordinateAfter(
      Coordinate coordinate)
    {
      if (coordinate == null)
      {
        throw new ArgumentNullException("coordinate");
      }

      if ((CurrentPartIndex < 0) ||
         (CurrentPart.Count < 2))
      {
        AddCoordinate(coordinate);
        return;
      }
      if (CurrentCoordinateIndex <= 0)
      {
        CurrentCoordinateIndex = CurrentPart.Count - 1;
      }
      CurrentPart.Insert(CurrentCoordinateIndex + 1, coordinate);
      CurrentCoordinateIndex += 1;
    }

    /// <summary>
    /// Inserts the range after the current vertex, then advances the current index by the number
    /// inserted, so the last inserted coordinate becomes current.
    /// </summary>
    public override void InsertCoordinatesAfter(
      CoordinateCollection coordinates)
    {
      if (coordinates == null)
      {
        throw new ArgumentNullException("coordinates");
      }

      if (coordinates.Count == 0)
      {
        return;
      }

      if ((CurrentPartIndex < 0) ||
         (CurrentPart.Count < 2))
      {
        AddCoordinates(coordinates);
        return;
      }

      if (CurrentCoordinateIndex <= 0)
      {
        CurrentCoordinateIndex = CurrentPart.Count - 1;
      }
      CurrentPart.InsertRange(CurrentCoordinateIndex + 1, coordinates);
      CurrentCoordinateIndex += coordinates.Count;
    }

    /// <summary>
    /// Setting the same value does nothing, and with no current part the index is forced to -1.
    /// Values outside -1..Count-1 throw. An index naming the last slot of a part with more than two
    /// coordinates is moved back one, because in a closed ring that slot repeats the first; for
    /// example, Count 5 with value 4 gives 3.
    /// </summary>
    public override int CurrentCoordinateIndex
    {
      get
      {
        return base.CurrentCoordinateIndex;
      }
      set
      {
        if (CurrentCoordinateIndex == value)
        {
          return;
        }

        if (CurrentPartIndex < 0)
        {
          base.CurrentCoordinateIndex = -1;
          return;
        }

        if ((value < -1) ||
           (value > CurrentPart.Count - 1))
        {
          throw new ArgumentOutOfRangeException("value");
        }
        if ((CurrentPart.Count > 2) &&
           (value == CurrentPart.Count - 1))
        {
          value--;
        }

        base.CurrentCoordinateIndex = value;
      }
    }


    /// <summary>
    /// Runs the label-point operator on the converted polygon and wraps the returned X and Y in a
    /// new Point.
    /// </summary>
    public Point LabelPointForPolygon()
    {
      var geometry = ((IGeometry)this).ConvertGeometry();
      var operation = (aldeVio.OperatorLabelPoint)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.LabelPoint);
      var result = operation.Execute(geometry, null) as aldeVio.Point;

      return new Point(result.GetX(), result.GetY());
    }

    /// <summary>
    /// Throws ArgumentException when either converted geometry is empty. The cursor is read until
    /// Next yields nothing that casts to a polygon, and results with no paths are skipped. Each
    /// result path becomes a part of a new Polygon, and this polygon is not modified.
    /// </summary>
    public IList<Polygon> Cut(Polyline polyline)
    {
      var pline = (aldeVio.Polyline)((IGeometry)polyline).ConvertGeometry();
      var geometry = ((IGeometry)this).ConvertGeometry();

      if (pline.IsEmpty() || geometry.IsEmpty())
        throw new ArgumentException("Empty Geometry");

      var operation = (aldeVio.OperatorCut)
        aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(
          aldeVio.Operator.OperatorType.Cut);

      var result = operation.Execute(true, geometry, pline, null, null);
      var coordinates = new CoordinateCollection();
      IList<Polygon> partPolygons = new List<Polygon>();
      for (; ; )
      {
        var outPoly = result.Next() as aldeVio.Polygon;

        if (null == outPoly)
        {
          break; 
        }

        var part = new Polygon();

        for (int p = 0; p < outPoly.GetPathCount(); p++)
        {
          coordinates.Clear();

          for (int c = outPoly.GetPathStart(p);
               c < outPoly.GetPathEnd(p); c++)
          {
            var poly = outPoly.GetXY(c);
            coordinates.Add(new Coordinate(poly.x, poly.y));
          }

          part.AddPart(coordinates);
        }

        if (outPoly.GetPathCount() > 0)
        {
          partPolygons.Add(part);
        }
      }

      return partPolygons;
    }

    /// <summary>
    /// The input polygons and this one go into a single union call, and only the first cursor
    /// result is read. Its paths are copied into a new Polygon, leaving the inputs and this polygon
    /// unchanged.
    /// </summary>
    public Polygon Union(IList<Polygon> polygons)
    {
      IList<aldeVio.Geometry> geometries = new List<aldeVio.Geometry>();

      for (int i = 0; i < polygons.Count(); i++)
      {
        geometries.Add((polygons[i] as IGeometry).ConvertGeometry());
      }

      geometries.Add((this as IGeometry).ConvertGeometry());

      aldeVio.OperatorUnion operation = (aldeVio.OperatorUnion)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Union);
      aldeVio.GeometryCursor result = operation.Execute(geometries, null,null);
      aldeVio.Polygon resulted_polygon = result.Next() as aldeVio.Polygon;
      var partscount = resulted_polygon.GetPathCount();

      Polygon p = new Polygon();
      CoordinateCollection coords = new CoordinateCollection();
      for (var pathIndex = 0; pathIndex < partscount; pathIndex++)
      {
        coords.Clear();

        for (var pointIndex = resulted_polygon.GetPathStart(pathIndex); pointIndex < resulted_polygon.GetPathEnd(pathIndex); pointIndex++)
        {
          aldeVio.Point2D mapPt = resulted_polygon.GetXY(pointIndex);
          coords.Add(new Coordinate(mapPt.x, mapPt.y));
        }
        p.AddPart(coords);
      }
      return p;
    }

    /// <summary>
    /// Runs the simplify operator on a converted copy and rebuilds its paths into a new Polygon,
    /// leaving this polygon unchanged.
    /// </summary>
    public Polygon Simplify()
    {
      aldeVio.OperatorSimplify OperatorSimplify = (aldeVio.OperatorSimplify)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Simplify);
      aldeVio.Polygon outPoly = OperatorSimplify.Execute((this as IGeometry).ConvertGeometry(), null, true, null) as aldeVio.Polygon;
      var partscount = outPoly.GetPathCount();
      Polygon p = new Polygon();
      CoordinateCollection coords = new CoordinateCollection();
      for (var pathIndex = 0; pathIndex < partscount; pathIndex++)
      {
        coords.Clear();

        for (var pointIndex = outPoly.GetPathStart(pathIndex); pointIndex < outPoly.GetPathEnd(pathIndex); pointIndex++)
        {
          aldeVio.Point2D mapPt = outPoly.GetXY(pointIndex);
          coords.Add(new Coordinate(mapPt.x, mapPt.y));
        }
        p.AddPart(coords);
      }

      return p;
    }

    /// <summary>
    /// Passes this polygon as the first operand and inputPolygon as the second, then rebuilds the
    /// resulting paths into a new Polygon.
    /// </summary>
    public Polygon Difference(Polygon inputPolygon)
    {
      aldeVio.OperatorDifference OperatorDifference = (aldeVio.OperatorDifference)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.Difference);
      aldeVio.Polygon difference = OperatorDifference.Execute((this as IGeometry).ConvertGeometry(), (inputPolygon as IGeometry).ConvertGeometry(), null, null) as aldeVio.Polygon;

      var partscount = difference.GetPathCount();
      Polygon p = new Polygon();
      CoordinateCollection coords = new CoordinateCollection();
      for (var pathIndex = 0; pathIndex < partscount; pathIndex++)
      {
        coords.Clear();

        for (var pointIndex = difference.GetPathStart(pathIndex); pointIndex < difference.GetPathEnd(pathIndex); pointIndex++)
        {
          aldeVio.Point2D mapPt = difference.GetXY(pointIndex);
          coords.Add(new Coordinate(mapPt.x, mapPt.y));
        }
        p.AddPart(coords);
      }

      return p;
    }
  }
}
