/*
 * Wraps a PE coordinate system object and offers operations in its terms: creation from a factory
 * code or a definition string, type and code queries, geodesic measurements, conversion to and
 * from grid and angle notations, WGS84 and GPS coordinate conversion, and reprojection of binary
 * shape buffers. The two Create overloads build instances and choose a geographic or projected
 * subclass from the PE type. The notation methods pass coordinates through this system's
 * geographic coordinate system, and project them in place when the system is projected. WGS84 and
 * GPS conversions share lazily created SpatialReferenceConverter objects held in fields. Dispose
 * releases the WGS84 converter and deletes the PE object, which leaves PeCoordsys null.
 */
using System;
using System.Collections.Generic;

using ESRI.ArcGIS.Mobile.Geometries;

using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
  /// <summary>
  /// Represents the spatial reference that specifies the coordinate
  /// system used to describe coordinates in a spatial dataset.
  /// </summary>
  public abstract class SpatialReference : IDisposable
  {
    /// <summary>
    /// Holds the PE coordinate system that this instance owns. The constructor sets it once, and
    /// Dispose(true) deletes and clears it.
    /// </summary>
    private PeCoordsys _coordsys;

    /// <summary>
    /// Caches the Unit, which is built on the first read of the Unit property and reused after
    /// that.
    /// </summary>
    private Unit _unit;

    /// <summary>
    /// The factory code of the WGS84 spatial reference.
    /// </summary>
    public static int Wgs84Code
    {
      get
      {
        // CreateWgs84SpatialReference uses this value, and so does Create(string) when its input
        // is null or empty.
        return 4326;
      }
    }

    /// <summary>
    /// Creates a spatial reference using the enumeration value, <paramref name="code"/>, that corresponds
    /// to the spatial reference factory code.
    /// </summary>
    /// <param name="code">A <see cref="Int32"/> value specifying the spatial reference factory code.</param>
    /// <returns>A new SpatialReference object.</returns>
    /// <exception cref="System.ArgumentOutOfRangeException">
    /// code must be > -1.
    /// </exception>
    /// <exception cref="System.ArgumentException">
    /// The factory code does not correspond to a valid spatial reference factory code.
    /// </exception>
    public static SpatialReference Create(int code)
    {
      // Negative codes are rejected before the factory sees them. Zero passes through, and it ends
      // in the ArgumentException below unless the factory returns a geographic or projected system
      // for it.
      if (code < 0)
      {
        throw new ArgumentOutOfRangeException("code");
      }

      // The factory returns null for a code it does not know, and that null falls through to the
      // exception at the end.
      PeCoordsys coordsys = PeFactory.coordsys(code);
      if (coordsys != null)
      {
        // Only two PE types become instances: GEOGCS gives GeographicCoordinateSystem and PROJCS
        // gives ProjectedCoordinateSystem. Any other type is refused with ArgumentException.
        if (coordsys.getType() == (int)PeType.PE_TYPE_GEOGCS)
        {
          return new GeographicCoordinateSystem(coordsys);
        }
        else if (coordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
        {
          return new ProjectedCoordinateSystem(coordsys);
        }
      }

      throw new ArgumentException(Properties.Resources.InvalidOperationException_InvalidCoordinateSystem);
    }

    /// <summary>
    /// Creates a spatial reference using the coordinate system string, <paramref name="coordinateSystemString"/>.
    /// </summary>
    /// <param name="coordinateSystemString">A <see cref="System.String"/> value describing the coordinate system.</param>
    /// <returns>A new SpatialReference object.</returns>
    /// <exception cref="System.ArgumentException">
    /// Unable to create spatial reference.
    /// </exception>
    public static SpatialReference Create(string coordinateSystemString)
    {
      // Null or empty input does not fail. It returns a new WGS84 reference built from factory
      // code 4326.
      if (string.IsNullOrEmpty(coordinateSystemString))
      {
        return SpatialReference.CreateWgs84SpatialReference();
      }

      // Tabs, line feeds and carriage returns are removed so that a definition spread over several
      // lines parses as one line. Spaces are kept. For example, "GEOGCS[...,\r\n\tDATUM[...]]"
      // becomes "GEOGCS[...,DATUM[...]]".
      coordinateSystemString = coordinateSystemString.Replace("\t", "");
      coordinateSystemString = coordinateSystemString.Replace("\n", "");
      coordinateSystemString = coordinateSystemString.Replace("\r", "");

      // fromString returns null for text it cannot parse. The ArgumentException below then
      // receives the cleaned string as its parameter-name argument.
      PeCoordsys coordsys = PeCoordsys.fromString(coordinateSystemString);
      if (coordsys != null)
      {
        if (coordsys.getType() == (int)PeType.PE_TYPE_GEOGCS)
        {
          return new GeographicCoordinateSystem(coordsys);
        }
        else if (coordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
        {
          return new ProjectedCoordinateSystem(coordsys);
        }
      }

      throw new ArgumentException(Properties.Resources.InvalidOperationException_InvalidCoordinateSystem, coordinateSystemString);
    }
    
    /// <summary>
    /// Initializes a new instance of the SpatialReference class using a pointer of class type PeCoordsys.
    /// </summary>
    /// <param name="coordsys"></param>
    internal SpatialReference(PeCoordsys coordsys)
    {
      // Stores the reference to the PE object. This instance then owns it and deletes it in
      // Dispose.
      _coordsys = coordsys; 
    }

    /// <summary>
    /// The finalizer calls Dispose(false), which releases nothing. The PE object and the WGS84
    /// converter are freed only by an explicit Dispose.
    /// </summary>
    ~SpatialReference()
    {
      Dispose(false);
    }

    /// <summary>
    /// A boolean value indicating whether the spatial reference is a projected coordinated system.
    /// </summary>
    public bool IsAProjectedCoordinateSystem
    {
      get
      {
        // Only PE_TYPE_PROJCS counts as projected. Each call asks the PE object again, because the
        // type is not cached.
        if (PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS) return true;
        return false;
      }
    }

    /// <summary>
    /// A boolean value indicating whether the spatial reference is a geographic coordinated system.
    /// </summary>
    public bool IsAGeographicCoordinateSystem
    {
      get
      {
        if (PeCoordsys.getType() == (int)PeType.PE_TYPE_GEOGCS) return true;
        return false;
      }
    }

    /// <summary>
    /// The factory code of the spatial reference.
    /// </summary>
    public int FactoryCode
    {
      get
      {
        // Asks the PE factory for the code of the wrapped system. The geodesic methods treat a
        // result of zero or below as "no usable code" and fall back to the definition text.
        return PeFactory.getCode(PeCoordsys);
      }
    }

    /// <summary>
    /// The geographic coordinate system factory code of the spatial reference.
    /// </summary>
    public int GeographicCoordinateSystemFactoryCode
    {
      get
      {
        // A geographic system reports its own code. Any other type is cast to PeProjcs, and the
        // code of its base geographic system is returned.
        if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_GEOGCS)
        {
          return (PeFactory.getCode((this.PeCoordsys as PeGeogcs)));
        }
        //PE_TYPE_PROJCS
        return (PeFactory.getCode((this.PeCoordsys as PeProjcs).getGeogcs()));
      }
    }

    /// <summary>
    /// Creates a spatial reference WGS84 (World Geographic System of 1984)
    /// </summary>
    /// <returns></returns>
    public static SpatialReference CreateWgs84SpatialReference()
    {
      // Goes through Create(int), so it throws ArgumentException if the factory cannot build code
      // 4326.
      return SpatialReference.Create(SpatialReference.Wgs84Code);
    }

    /// <summary>
    /// Gets the underlying coordinate system.
    /// </summary>
    internal PeCoordsys PeCoordsys
    {
      get
      {
        return _coordsys;
      }
    }

    internal bool IsWebMercator
    {
      get
      {
        // These four codes form one group. Two references whose codes are both in the list compare
        // as equivalent in EquivalentTo, whatever their PE definitions say. For example, 3857 or
        // 102100 returns true, while 4326 returns false.
        switch (this.FactoryCode)
        {
          case 3857:
          case 3785:
          case 102100:
          case 102113:
            return true;
        }
        return false;
      }
    }

    /// <summary>
    /// Converter between WGS84 and this reference, created on first use. Dispose(true) disposes it,
    /// and so does the property setter when it is replaced.
    /// </summary>
    private SpatialReferenceConverter _wgs84Converter;

    /// <summary>
    /// Converter used by the FromGps overloads. It stays null until its first read, when it takes
    /// the same object as the WGS84 converter.
    /// </summary>
    private SpatialReferenceConverter _gpsConverter;

    public SpatialReferenceConverter GpsSpatialReferenceConverter
    {
      get
      {
        // Until a converter is assigned, GPS input is treated like WGS84 input, because this field
        // shares the WGS84 converter instance.
        if (_gpsConverter == null)
        {
          _gpsConverter = Wgs84SpatialReferenceConverter;
        }

        return _gpsConverter;
      }
      set
      {
        if (value == null)
        {
          throw new ArgumentNullException("value");
        }

        // A converter is accepted only if its SpatialReference2 is this exact instance, checked by
        // reference identity rather than EquivalentTo. This matters because FromGps converts from
        // side 1 to side 2, so side 2 must be this reference.
        if (ReferenceEquals(value.SpatialReference2, this))
        {
          _gpsConverter = value;
        }
        else
        {
          throw new ArgumentException();
        }
      }
    }

    internal SpatialReferenceConverter Wgs84SpatialReferenceConverter
    {
      get
      {
        if (_wgs84Converter == null)
        {
          // The converter is built with this instance as its argument. ToWgs84 runs it from side 2
          // to side 1, and FromWgs84 runs it from side 1 to side 2.
          _wgs84Converter = new SpatialReferenceConverter(this);
        }

        return _wgs84Converter;
      }
      set
      {
        // Replacing the converter disposes the old one first. Assigning null leaves the field
        // empty, so the getter builds a fresh converter on the next read.
        if (_wgs84Converter != null)
        {
          _wgs84Converter.Dispose();
          _wgs84Converter = null;
        }

        _wgs84Converter = value;
      }
    }

    public GeoTransformation Wgs84GeoTransformation
    {
      get
      {
        if (Wgs84SpatialReferenceConverter == null)
        {
          return null;
        }
        else
        {
          return Wgs84SpatialReferenceConverter.GeoTransformation;
        }
      }
      set
      {
        if (value == null)
        {
          throw new ArgumentNullException("value");
        }

        // The new transformation must pass Validate against the current one, or ArgumentException
        // is thrown. Reading the converter here creates it if it does not exist yet.
        if (!value.Validate(Wgs84SpatialReferenceConverter.GeoTransformation))
        {
          throw new ArgumentException();
        }

        Wgs84SpatialReferenceConverter.GeoTransformation = value;
      }
    }

    public Unit Unit
    {
      get
      {
        // The Unit is created once, bound to this reference, and returned on every later read.
        if (_unit == null)
        {
          _unit = new Unit(this);
        }

        return _unit;
      }
    }

    /// <summary>
    /// Gets the string that represents the WGS 1984 geographic coordinate
    /// system suitable for use with the SpatialReference constructors.
    /// </summary>
    public static string Wgs1984String
    {
      get
      {
        return "GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";
      }
    }

    public static string Wgs1984GeoTransformationString
    {
      get
      {
        return "GEOGTRAN[\"MGI_To_ETRS_1989_4\",GEOGCS[\"GCS_MGI\",DATUM[\"D_MGI\",SPHEROID[\"Bessel_1841\",6377397.155,299.1528128]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],GEOGCS[\"GCS_ETRS_1989\",DATUM[\"D_ETRS_1989\",SPHEROID[\"GRS_1980\",6378137.0,298.257222101]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],METHOD[\"Coordinate_Frame\"],PARAMETER[\"X_Axis_Translation\",601.705],PARAMETER[\"Y_Axis_Translation\",84.263],PARAMETER[\"Z_Axis_Translation\",485.227],PARAMETER[\"X_Axis_Rotation\",-4.7354],PARAMETER[\"Y_Axis_Rotation\",-1.3145],PARAMETER[\"Z_Axis_Rotation\",-5.393],PARAMETER[\"Scale_Difference\",-2.3887]]";
      }
    }

    internal PeGeogcs PeGeographicCoordinateSystem
    {
      get
      {
        // A geographic system is its own GCS. For any other type, the wrapped object is cast to
        // PeProjcs and its base GCS is returned. The notation methods read and write their strings
        // against this GCS.
        if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_GEOGCS)
        {
          return (this.PeCoordsys as PeGeogcs);
        }

        PeProjcs projcs = (this.PeCoordsys as PeProjcs);
        return projcs.getGeogcs();
      }
    }

    internal double SemiAxis
    {
      get
      {
        // Reads the axis of the spheroid of the datum, taken either from the geographic system
        // directly or from the projected system's base GCS. GeodesicOffset passes this value to
        // the PE geodesic routine.
        if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_GEOGCS)
        {
          return (this.PeCoordsys as PeGeogcs).getDatum().getSpheroid().getAxis();
        }
        return (this.PeCoordsys as PeProjcs).getGeogcs().getDatum().getSpheroid().getAxis();
      }
    }

    internal double Flatenning
    {
      get
      {
        // Reads the flattening from the same spheroid as SemiAxis, by the same two routes.
        if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_GEOGCS)
        {
          return (this.PeCoordsys as PeGeogcs).getDatum().getSpheroid().getFlattening();
        }
        return (this.PeCoordsys as PeProjcs).getGeogcs().getDatum().getSpheroid().getFlattening();
      }
    }

    public string CoordinateSystemString
    {
      get
      {
        // Serializes the PE object to text. The geodesic methods parse this text again when
        // FactoryCode is not positive.
        return PeCoordsys.toString();
      }
    }

    public string CoordinateSystemName
    {
      get
      {
        return PeCoordsys.getName();
      }
    }

    /// <summary>
    /// Determines if the specified SpatialReference is equal to this SpatialReference.
    /// </summary>
    /// <param name="other"></param>
    /// <returns>Returns a boolean.</returns>
    public bool EquivalentTo(SpatialReference other)
    {
      // A null argument is never equivalent.
      if (ReferenceEquals(other, null))
      {
        return false;
      }

      // This check runs before the PE comparison, so two references that both report IsWebMercator
      // match even if their definitions differ.
      if (IsWebMercator && other.IsWebMercator) return true;

      // In every other case, equivalence is decided by the PE isEqual test on the two definitions.
      return PeCoordsys.isEqual(other.PeCoordsys);
    }

    public double GeodesicLength(Polyline polyline)
    {
      // Each call fetches the operator from the aldeVio local factory and builds a fresh aldeVio
      // spatial reference. Nothing is cached between calls.
      aldeVio.OperatorGeodeticLength geodeticLengthOp =
        (aldeVio.OperatorGeodeticLength)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.GeodeticLength);

      // A positive factory code is used directly. For a code of zero or below, the aldeVio
      // reference is built from CoordinateSystemString instead.
      aldeVio.SpatialReference spatialReference = (FactoryCode > 0) ? aldeVio.SpatialReference.Create(FactoryCode) : aldeVio.SpatialReference.Create(this.CoordinateSystemString);

      // Converts the polyline to the aldeVio geometry type and measures it along geodesic curves.
      // The final null argument is passed through unchanged.
      return geodeticLengthOp.Execute(((IGeometry)polyline).ConvertGeometry(), spatialReference, aldeVio.GeodeticCurve.Type.TYPE_GEODESIC, null);
    }

    public double GeodesicPerimeter(Polygon polygon)
    {
      aldeVio.OperatorGeodeticLength geodeticLengthOp =
        (aldeVio.OperatorGeodeticLength)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.GeodeticLength);

      aldeVio.SpatialReference spatialReference = (FactoryCode > 0) ? aldeVio.SpatialReference.Create(FactoryCode) : aldeVio.SpatialReference.Create(this.CoordinateSystemString);

      // Measures the boundary length of the polygon with the same length operator that polylines
      // use.
      return geodeticLengthOp.Execute(((IGeometry)polygon).ConvertGeometry(), spatialReference, aldeVio.GeodeticCurve.Type.TYPE_GEODESIC, null);
    }

    public double GeodesicDistance(Point point1, Point point2)
    {
      aldeVio.OperatorGeodeticDistance geodeticDistanceOp =
        (aldeVio.OperatorGeodeticDistance)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.GeodeticDistance);

      aldeVio.SpatialReference spatialReference = (FactoryCode > 0) ? aldeVio.SpatialReference.Create(FactoryCode) : aldeVio.SpatialReference.Create(this.CoordinateSystemString);

      // Converts both points and measures the geodesic between them in this reference.
      return geodeticDistanceOp.Execute(((IGeometry)point1).ConvertGeometry(), ((IGeometry)point2).ConvertGeometry(), spatialReference, aldeVio.GeodeticCurve.Type.TYPE_GEODESIC, null);
    }

    public double GeodesicArea(Polygon polygon)
    {
      aldeVio.OperatorGeodeticArea geodeticAreaOp =
        (aldeVio.OperatorGeodeticArea)aldeVio.OperatorFactoryLocal.GetInstance().GetOperator(aldeVio.Operator.OperatorType.GeodeticArea);

      aldeVio.SpatialReference spatialReference = (FactoryCode > 0) ? aldeVio.SpatialReference.Create(FactoryCode) : aldeVio.SpatialReference.Create(this.CoordinateSystemString);
      
      // Area follows the same pattern as the length methods, using the geodesic area operator.
      return geodeticAreaOp.Execute(((IGeometry)polygon).ConvertGeometry(), spatialReference, aldeVio.GeodeticCurve.Type.TYPE_GEODESIC, null);
    }

    /// <summary>
    /// Returns the point given a distance and direction from a given point.
    /// </summary>
    /// <param name="coordinate"></param>
    /// <param name="distance"></param>
    /// <param name="bearing"></param>
    /// <returns></returns>
    public Coordinate GeodesicOffset(Coordinate coordinate, double distance, double bearing)
    {
      double semimajor, eccSquared;
      PeDouble X = new PeDouble();
      PeDouble Y = new PeDouble();
      semimajor = Flatenning;
      // eccSquared is f(2 − f), where f is the Flatenning value stored in semimajor. For example,
      // f = 0.01 gives 0.01 × 1.99 = 0.0199.
      eccSquared = semimajor * (2 - semimajor);
      //If projectd, convert the coordinate to geographic
      if (IsAProjectedCoordinateSystem)
      {
        //Always in WGS84
        coordinate = ToWgs84(coordinate);
      }

      // Converts degrees to radians. X, Y and the bearing are scaled this way, so a bearing of 90
      // becomes about 1.5708. The distance is passed unscaled.
      double d2r = 0.017453292519943295;
      double x = coordinate.X * d2r;
      double y = coordinate.Y * d2r;
      bearing = bearing * d2r;
      // The PE routine writes the destination X and Y in radians into the PeDouble holders. It
      // uses this reference's semi-axis and the eccSquared computed above.
      PeLineType.geodesic_coordinate(SemiAxis, eccSquared, x, y, distance, bearing, X, Y);
      // 57.29577951308232 is the reciprocal of d2r, so this turns the radian results back into
      // degrees.
      X.val = X.val * 57.29577951308232;
      Y.val = Y.val * 57.29577951308232;

      // For a projected reference, the degree result is mapped back from WGS84, so input and
      // output share this reference's units. A geographic reference returns the degrees directly.
      if (IsAProjectedCoordinateSystem)
      {
        return FromWgs84(new Coordinate(X.val, Y.val));
      }
      return new Coordinate(X.val, Y.val);
    }

    public Coordinate FromGps(Coordinate coordinate)
    {
      // Converts from side 1 to side 2 of the GPS converter. By default, that converter is the
      // WGS84 converter.
      if (GpsSpatialReferenceConverter == null)
      {
        throw new InvalidOperationException();
      }

      return GpsSpatialReferenceConverter.FromSpatialReference1ToSpatialReference2(coordinate);
    }

    public Coordinate FromGps(double longitude, double latitude)
    {
      // Allocates a new Coordinate and fills it through the overload that takes a target
      // Coordinate, which in turn calls the ref overload.
      Coordinate queryCoordinate = new Coordinate();
      FromGps(longitude, latitude, queryCoordinate);
      return queryCoordinate;
    }

    public void FromGps(double longitude, double latitude, ref double x, ref double y)
    {
      if (Wgs84SpatialReferenceConverter == null)
      {
        throw new InvalidOperationException();
      }

      // A one-row [1,2] array carries the point. The converter updates it in place, and row 0 is
      // read back into x and y.
      double[,] coordinateArray = new double[1, 2] { { longitude, latitude } };
      // This uses GpsSpatialReferenceConverter, which can be a different object from the WGS84
      // converter once a GPS converter has been assigned.
      GpsSpatialReferenceConverter.FromSpatialReference1ToSpatialReference2(coordinateArray);
      x = coordinateArray[0, 0];
      y = coordinateArray[0, 1];
    }

    public void FromGps(double longitude, double latitude, Coordinate queryCoordinate)
    {
      // The target must already exist. Assign replaces its values, so one Coordinate can be reused
      // across many calls.
      if (queryCoordinate == null)
      {
        throw new ArgumentNullException("queryCoordinate");
      }

      double x = 0;
      double y = 0;
      FromGps(longitude, latitude, ref x, ref y);
      queryCoordinate.Assign(x, y);
    }

    public CoordinateCollection FromMilitaryGrid(MgrsConversionMode mode, IList<string> mgrsStrings)
    {
      // Null or empty input returns an empty collection instead of throwing.
      if ((mgrsStrings == null) || (mgrsStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      // The list is copied into an array because the PE call takes string[]. The points array has
      // one row per string, with column 0 for X and column 1 for Y.
      string[] mgrsStringArray = new string[mgrsStrings.Count];
      mgrsStrings.CopyTo(mgrsStringArray, 0);

      double[,] points = new double[mgrsStrings.Count, 2];
      // PE parses each MGRS string into geographic values of this reference's GCS and writes them
      // into points. The mode is passed as its integer value.
      PeNotationMgrs.mgrs_to_geog_extended(PeGeographicCoordinateSystem, mgrsStringArray.Length, mgrsStringArray, (int)mode, points);
      // For a projected reference, the geographic results are projected in place. points.Length
      // counts every cell, so shifting right by one gives the row count: 3 strings give a Length
      // of 6, and 6 >> 1 = 3.
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      // Rows become Coordinates in input order, so result i belongs to string i.
      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < mgrsStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    public CoordinateCollection FromUnitedStatesNationalGrid(IList<string> usngStrings)
    {
      if ((usngStrings == null) || (usngStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      string[] usngStringArray = new string[usngStrings.Count];
      usngStrings.CopyTo(usngStringArray, 0);

      double[,] points = new double[usngStrings.Count, 2];
      // Same pipeline as the MGRS method: USNG strings are parsed into geographic rows. This PE
      // call takes no mode.
      PeNotationUsng.usng_to_geog(PeGeographicCoordinateSystem, usngStringArray.Length, usngStringArray, points);
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        // Projects the rows in place when the reference is projected. The row count is again
        // Length >> 1.
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < usngStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    public CoordinateCollection FromUniversalTransverseMercator(UtmConversionMode mode, IList<string> utmStrings)
    {
      if ((utmStrings == null) || (utmStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      string[] utmStringArray = new string[utmStrings.Count];
      utmStrings.CopyTo(utmStringArray, 0);

      double[,] points = new double[utmStrings.Count, 2];
      // UTM strings are parsed with the given mode into geographic rows of this reference's GCS.
      PeNotationUtm.utm_to_geog(PeGeographicCoordinateSystem, utmStringArray.Length, utmStringArray, (int)mode, points);
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        // The in-place projection step is the same as in the other notation readers.
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < utmStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    public CoordinateCollection FromWorldGeographicReference(IList<string> wgrsStrings)
    {
      if ((wgrsStrings == null) || (wgrsStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      string[] wgrsStringArray = new string[wgrsStrings.Count];
      wgrsStrings.CopyTo(wgrsStringArray, 0);

      double[,] points = new double[wgrsStrings.Count, 2];
      // Georef strings are parsed into geographic rows. This PE call takes no mode.
      PeNotationGeoref.georef_to_geog(PeGeographicCoordinateSystem, wgrsStringArray.Length, wgrsStringArray, points);
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < wgrsStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    public CoordinateCollection FromGlobalArea(GarsConversionMode mode, IList<string> garsStrings)
    {
      if ((garsStrings == null) || (garsStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      string[] garsStringArray = new string[garsStrings.Count];
      garsStrings.CopyTo(garsStringArray, 0);

      double[,] points = new double[garsStrings.Count, 2];
      // GARS strings are parsed with the given mode into geographic rows.
      PeNotationGars.gars_to_geog(PeGeographicCoordinateSystem, garsStringArray.Length, garsStringArray, (int)mode, points);
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < garsStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    public CoordinateCollection FromDegreeMinuteSecond(IList<string> dmsStrings)
    {
      if ((dmsStrings == null) || (dmsStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      string[] dmsStringArray = new string[dmsStrings.Count];
      dmsStrings.CopyTo(dmsStringArray, 0);

      double[,] points = new double[dmsStrings.Count, 2];
      // Degree-minute-second strings are parsed into geographic rows in this reference's GCS.
      PeNotationDms.dms_to_geog(PeGeographicCoordinateSystem, dmsStringArray.Length, dmsStringArray, points);
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < dmsStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    public CoordinateCollection FromDegreeDecimalMinute(IList<string> ddmStrings)
    {
      if ((ddmStrings == null) || (ddmStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      string[] ddmStringArray = new string[ddmStrings.Count];
      ddmStrings.CopyTo(ddmStringArray, 0);

      double[,] points = new double[ddmStrings.Count, 2];
      // Degree-decimal-minute strings go through the same PE DMS notation class, using its ddm
      // parser.
      PeNotationDms.ddm_to_geog(PeGeographicCoordinateSystem, ddmStringArray.Length, ddmStringArray, points);
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < ddmStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    public CoordinateCollection FromDecimalDegree(IList<string> ddStrings)
    {
      if ((ddStrings == null) || (ddStrings.Count == 0))
      {
        return new CoordinateCollection();
      }

      string[] ddStringArray = new string[ddStrings.Count];
      ddStrings.CopyTo(ddStringArray, 0);

      double[,] points = new double[ddStrings.Count, 2];
      // Decimal-degree strings also go through the PE DMS notation class, using its dd parser.
      PeNotationDms.dd_to_geog(PeGeographicCoordinateSystem, ddStringArray.Length, ddStringArray, points);
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.geogToProj((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      CoordinateCollection Coordinates = new CoordinateCollection();
      for (int i = 0; i < ddStrings.Count; i++)
      {
        Coordinates.Add(new Coordinate(points[i, 0], points[i, 1]));
      }

      return Coordinates;
    }

    #region User Grid System

    public IList<string> ToMilitaryGrid(int numOfDigits, bool rounding, MgrsConversionMode mode, IList<Coordinate> coordinates)
    {
      // The digit count must be between 1 and 8. It is checked before the empty-input test, so a
      // bad count throws even for an empty or null list.
      if ((numOfDigits < 1) || (numOfDigits > 8))
      {
        throw new ArgumentOutOfRangeException("numOfDigits");
      }

      if ((coordinates == null) || (coordinates.Count == 0))
      {
        // Empty or null input returns an empty string array.
        return new string[0];
      }

      // The coordinates are copied into a fresh array, so the in-place projection below never
      // changes the caller's Coordinate objects.
      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }
      
      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        // A projected reference first turns X and Y into geographic values in place, because the
        // PE notation writers take geographic input. The row count is Length >> 1.
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] mgrsStringArray = new string[coordinates.Count];
      // PE fills mgrsStringArray with one string per row, in input order.
      PeNotationMgrs.geog_to_mgrs_extended(PeGeographicCoordinateSystem, coordinates.Count, points, numOfDigits, rounding, (int)mode, mgrsStringArray);
      return mgrsStringArray;
    }

    public IList<string> ToUnitedStatesNationalGrid(int numOfDigits, bool rounding, bool addSpaces, IList<Coordinate> coordinates)
    {
      // USNG uses the same range of 1 to 8 digits, checked before the empty-input test.
      if ((numOfDigits < 1) || (numOfDigits > 8))
      {
        throw new ArgumentOutOfRangeException("numOfDigits");
      }

      if ((coordinates == null) || (coordinates.Count == 0))
      {
        return new string[0];
      }
      
      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }

      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] usngStringArray = new string[coordinates.Count];
      // addSpaces is passed straight through to PE along with the digit count and rounding flag.
      PeNotationUsng.geog_to_usng(PeGeographicCoordinateSystem, coordinates.Count, points, numOfDigits, rounding, addSpaces, usngStringArray);
      return usngStringArray;
    }

    public IList<string> ToUniversalTransverseMercator(UtmConversionMode mode, IList<Coordinate> coordinates)
    {
      // UTM takes no digit count, so only the empty-input case is tested.
      if ((coordinates == null) || (coordinates.Count == 0))
      {
        return new string[0];
      }

      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }

      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] utmStringArray = new string[coordinates.Count];
      PeNotationUtm.geog_to_utm(PeGeographicCoordinateSystem, coordinates.Count, points, (int)mode, utmStringArray);
      return utmStringArray;
    }

    public IList<string> ToWorldGeographicReference(int numOfDigits, bool rounding, IList<Coordinate> coordinates)
    {
      // Georef accepts 2 to 9 digits, so both bounds are one higher than for MGRS and USNG.
      if ((numOfDigits < 2) || (numOfDigits > 9))
      {
        throw new ArgumentOutOfRangeException("numOfDigits");
      }

      if ((coordinates == null) || (coordinates.Count == 0))
      {
        return new string[0];
      }

      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }

      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] wgrsArray = new string[coordinates.Count];
      // PE fills wgrsArray with one georef string per input coordinate, in input order.
      PeNotationGeoref.geog_to_georef(PeGeographicCoordinateSystem, coordinates.Count, points, numOfDigits, rounding, wgrsArray);
      return wgrsArray;
    }

    public IList<string> ToGlobalArea(IList<Coordinate> coordinates)
    {
      // GARS takes neither a digit count nor a mode, so only the empty-input test applies.
      if ((coordinates == null) || (coordinates.Count == 0))
      {
        return new string[0];
      }

      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }

      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] garsStringArray = new string[coordinates.Count];
      Array.Clear(garsStringArray, 0, coordinates.Count);
      //PESR BUG - garsStringArray needs to be defined ie. not set to null
      PeNotationGars.geog_to_gars(PeGeographicCoordinateSystem, coordinates.Count, points, garsStringArray);
      return garsStringArray;
    }

    public IList<string> ToDegreeMinuteSecond(int precision, IList<Coordinate> coordinates)
    {
      // Precision must be between 0 and 8. Zero is allowed here, unlike the digit counts of the
      // grid methods.
      if ((precision < 0) || (precision > 8))
      {
        throw new ArgumentOutOfRangeException("precision");
      }

      if ((coordinates == null) || (coordinates.Count == 0))
      {
        return new string[0];
      }

      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }

      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] dmsStringArray = new string[coordinates.Count];
      // PE formats each geographic row as one DMS string with the given precision.
      PeNotationDms.geog_to_dms(PeGeographicCoordinateSystem, coordinates.Count, points, precision, dmsStringArray);
      return dmsStringArray;
    }

    public IList<string> ToDegreeDecimalMinutes(int precision, IList<Coordinate> coordinates)
    {
      if ((precision < 0) || (precision > 8))
      {
        // Uses the same precision range of 0 to 8 as the DMS writer.
        throw new ArgumentOutOfRangeException("precision");
      }

      if ((coordinates == null) || (coordinates.Count == 0))
      {
        return new string[0];
      }

      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }

      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] ddmStringArray = new string[coordinates.Count];
      // Each row becomes one degree-decimal-minute string.
      PeNotationDms.geog_to_ddm(PeGeographicCoordinateSystem, coordinates.Count, points, precision, ddmStringArray);
      return ddmStringArray;
    }

    public IList<string> ToDecimalDegree(int precision, IList<Coordinate> coordinates)
    {
      if ((precision < 0) || (precision > 8))
      {
        // Uses the same precision range of 0 to 8 as the DMS and DDM writers.
        throw new ArgumentOutOfRangeException("precision");
      }

      if ((coordinates == null) || (coordinates.Count == 0))
      {
        return new string[0];
      }

      double[,] points = new double[coordinates.Count, 2];
      for (int i = 0; i < coordinates.Count; i++)
      {
        points[i, 0] = coordinates[i].X;
        points[i, 1] = coordinates[i].Y;
      }

      if (this.PeCoordsys.getType() == (int)PeType.PE_TYPE_PROJCS)
      {
        PeCSTransformations.projToGeog((this.PeCoordsys as PeProjcs), (points.Length >> 1), points);
      }

      string[] ddmStringArray = new string[coordinates.Count];
      // Each row becomes one decimal-degree string. The array name is shared with the DDM method,
      // but the PE call here is geog_to_dd.
      PeNotationDms.geog_to_dd(PeGeographicCoordinateSystem, coordinates.Count, points, precision, ddmStringArray);
      return ddmStringArray;
    }
    #endregion

    #region WGS84

    /// <summary>
    /// Transforms the geographic coordinate in the current (projected) spatial reference system to a
    /// GCS WGS84 geographic coordinate.
    /// </summary>
    /// <param name="coordinate"></param>
    /// <returns></returns>
    public Coordinate ToWgs84(Coordinate coordinate)
    {
      if (Wgs84SpatialReferenceConverter == null)
      {
        throw new InvalidOperationException();
      }

      // ToWgs84 runs the shared converter in the reverse direction of FromWgs84, from side 2 to
      // side 1.
      return Wgs84SpatialReferenceConverter.FromSpatialReference2ToSpatialReference1(coordinate);
    }

    /// <summary>
    /// Transforms the geographic coordinates in the current (projected) spatial reference system to a GCS WGS84 geographic coordinate.
    /// </summary>
    /// <param name="coordinates"></param>
    /// <returns></returns>
    public CoordinateCollection ToWgs84(IList<Coordinate> coordinates)
    {
      if (Wgs84SpatialReferenceConverter == null)
      {
        throw new InvalidOperationException();
      }

      // The whole list is converted in one converter call, and the converter's collection is
      // returned.
      return Wgs84SpatialReferenceConverter.FromSpatialReference2ToSpatialReference1(coordinates);
    }

    /// <summary>
    /// Transforms a GCS WGS84 geographic coordinate to the current spatial reference system.
    /// </summary>
    /// <param name="coordinate"></param>
    /// <returns></returns>
    public Coordinate FromWgs84(Coordinate coordinate)
    {
      if (Wgs84SpatialReferenceConverter == null)
      {
        throw new InvalidOperationException();
      }

      // Runs the WGS84 converter from side 1 to side 2.
      return Wgs84SpatialReferenceConverter.FromSpatialReference1ToSpatialReference2(coordinate);
    }

    /// <summary>
    /// Transforms a GCS WGS84 geographic coordinate to the current spatial reference system.
    /// </summary>
    /// <param name="longitude"></param>
    /// <param name="latitude"></param>
    /// <returns></returns>
    public Coordinate FromWgs84(double longitude, double latitude)
    {
      // Allocates a result and delegates, so the conversion logic lives only in the ref overload.
      Coordinate queryCoordinate = new Coordinate();
      FromWgs84(longitude, latitude, queryCoordinate);
      return queryCoordinate;
    }

    /// <summary>
    /// Transforms a GCS WGS84 geographic coordinate to the current spatial reference system.
    /// </summary>
    /// <param name="longitude"></param>
    /// <param name="latitude"></param>
    /// <param name="x"></param>
    /// <param name="y"></param>
    public void FromWgs84(double longitude, double latitude, ref double x, ref double y)
    {
      if (Wgs84SpatialReferenceConverter == null)
      {
        throw new InvalidOperationException();
      }

      // A one-row array is converted in place by the WGS84 converter, and row 0 is read back.
      double[,] coordinateArray = new double[1, 2] { { longitude, latitude } };
      Wgs84SpatialReferenceConverter.FromSpatialReference1ToSpatialReference2(coordinateArray);
      x = coordinateArray[0, 0];
      y = coordinateArray[0, 1];
    }

    /// <summary>
    /// Transforms a GCS WGS84 geographic coordinate to the current spatial reference system.
    /// </summary>
    /// <param name="longitude"></param>
    /// <param name="latitude"></param>
    /// <param name="queryCoordinate"></param>
    public void FromWgs84(double longitude, double latitude, Coordinate queryCoordinate)
    {
      if (queryCoordinate == null)
      {
        throw new ArgumentNullException("queryCoordinate");
      }

      double x = 0;
      double y = 0;
      FromWgs84(longitude, latitude, ref x, ref y);
      queryCoordinate.Assign(x, y);
    }

    /// <summary>
    /// Transforms GCS WGS84 geographic coordinates to the current spatial reference system.
    /// </summary>
    /// <param name="coordinates"></param>
    /// <returns></returns>
    public CoordinateCollection FromWgs84(IList<Coordinate> coordinates)
    {
      if (Wgs84SpatialReferenceConverter == null)
      {
        throw new InvalidOperationException();
      }

      // Converts the list with one converter call, in the same direction as the single-coordinate
      // overloads.
      return Wgs84SpatialReferenceConverter.FromSpatialReference1ToSpatialReference2(coordinates);
    }

    internal byte[] FromWgs84EsriShape(byte[] buffer)
    {
      // A null or empty buffer returns null, not an empty buffer.
      if ((buffer == null) || (buffer.Length == 0)) return null;

      byte[] bufferEsriShape = null;
      using (System.IO.MemoryStream ms =new System.IO.MemoryStream())
      {
        // The reader walks the input buffer and the writer builds the output in ms. BinaryReader
        // and BinaryWriter always read and write values little-endian.
        System.IO.BinaryWriter bw = new System.IO.BinaryWriter(ms);
        System.IO.BinaryReader br = new System.IO.BinaryReader(new System.IO.MemoryStream(buffer));
        Coordinate coordinate = new Coordinate();
        try
        {
          // The first 32-bit integer is the shape type. A Null shape returns null, and no output
          // is produced.
          ShapeType shapeType = (ShapeType)br.ReadInt32();
          if (shapeType == ShapeType.Null)
          {
            return null;
          }

          // The shape type is copied unchanged in front of the converted coordinates.
          bw.Write((int)shapeType);
          switch (shapeType)
          {
            case ShapeType.Point:
            case ShapeType.PointZ:
            case ShapeType.PointM:
            case ShapeType.PointZM:
              {
                // Convert coordinate
                coordinate.X = br.ReadDouble();
                coordinate.Y = br.ReadDouble();
                // For point types, only X and Y are read, converted with FromGps and written. The
                // method returns at once with a 20-byte result: 4 bytes for the type and 8 each
                // for X and Y. The finally block still closes both streams.
                Coordinate convertedCoordinate = FromGps(coordinate);
                bw.Write(convertedCoordinate.X);
                bw.Write(convertedCoordinate.Y);
                bufferEsriShape= ms.ToArray();
                return bufferEsriShape;
              }
            default:
              {    
                    // Envelope
                    // Convert coordinate
                    coordinate.X = br.ReadDouble();
                    // Every non-point type begins with two X/Y pairs, and both pairs are converted
                    // through FromGps before the type-specific body is read.
                    coordinate.Y = br.ReadDouble();
                    Coordinate convertedCoordinate = FromGps(coordinate);
                    bw.Write(convertedCoordinate.X);
                    bw.Write(convertedCoordinate.Y);

                    coordinate.X = br.ReadDouble();
                    coordinate.Y = br.ReadDouble();
                    convertedCoordinate = FromGps(coordinate);
                    bw.Write(convertedCoordinate.X);
                    bw.Write(convertedCoordinate.Y);
              }
              break;
          }

          switch (shapeType)
          {
            case ShapeType.Polyline:
            case ShapeType.Polygon:
            case ShapeType.PolylineM:
            case ShapeType.PolygonM:
            case ShapeType.PolylineZ:
            case ShapeType.PolygonZ:
            case ShapeType.PolylineZM:
            case ShapeType.PolygonZM:
              {
                // The part count and point count are copied, and then each part's start index is
                // copied unconverted. For example, 2 parts and 10 points copy 2 integers and then
                // convert 10 X/Y pairs.
                int partCount = br.ReadInt32();
                int pointCount = br.ReadInt32();
                bw.Write(partCount);
                bw.Write(pointCount);
                for (int i = 0; i < partCount; i++)
                {
                  // Part
                  bw.Write(br.ReadInt32());
                }

                for (int i = 0; i < pointCount; i++)
                {
                  // Convert coordinate
                  coordinate.X = br.ReadDouble();
                  coordinate.Y = br.ReadDouble();
                  // Body points go through FromWgs84 and the WGS84 converter, whereas the two
                  // leading pairs went through FromGps.
                  Coordinate convertedCoordinate = FromWgs84(coordinate);
                  bw.Write(convertedCoordinate.X);
                  bw.Write(convertedCoordinate.Y);
                }
              }
              break;
            case ShapeType.Multipoint:
            case ShapeType.MultipointZ:
            case ShapeType.MultipointM:
            case ShapeType.MultipointZM:
              {
                // A multipoint carries a point count but no part list. Each of its points is
                // converted the same way.
                int pointCount = br.ReadInt32();
                bw.Write(pointCount);
                for (int i = 0; i < pointCount; i++)
                {
                  // Convert coordinate
                  coordinate.X = br.ReadDouble();
                  coordinate.Y = br.ReadDouble();
                  Coordinate convertedCoordinate = FromWgs84(coordinate);
                  bw.Write(convertedCoordinate.X);
                  bw.Write(convertedCoordinate.Y);
                }
              }
              break;
            default:
              {
                // Any other type is refused here, after its first four doubles have already been
                // read and converted.
                throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_UnsupportedShapeType);
              }
          }
        }
        finally
        {
          // Closing the writer also closes ms. MemoryStream.ToArray still works on a closed
          // stream, so the copy below stays valid.
          br.Close();
          bw.Close();
        }
        // Only bytes that the switches copied reach the output. Anything left in the input after
        // the last pair read is dropped.
        bufferEsriShape = ms.ToArray();
      }

      return bufferEsriShape;
    }

    internal byte[] ToWgs84EsriShape(byte[] buffer)
    {
      // Null or empty input returns null, the same rule as the reverse method.
      if ((buffer == null) || (buffer.Length == 0)) return null;

      byte[] bufferEsriShape = null;

      using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
      {
        System.IO.BinaryWriter bw = new System.IO.BinaryWriter(ms);
        System.IO.BinaryReader br = new System.IO.BinaryReader(new System.IO.MemoryStream(buffer));
        Coordinate coordinate = new Coordinate();
        try
        {
          // Reads the shape type first. A Null shape returns null with no output.
          ShapeType shapeType = (ShapeType)br.ReadInt32();
          if (shapeType == ShapeType.Null)
          {
            return null;
          }

          bw.Write((int)shapeType);
          switch (shapeType)
          {
            case ShapeType.Point:
            case ShapeType.PointZ:
            case ShapeType.PointM:
            case ShapeType.PointZM:
              {
                // Convert coordinate
                coordinate.X = br.ReadDouble();
                coordinate.Y = br.ReadDouble();
                // This is the mirror of FromWgs84EsriShape, except that every pair, leading and
                // body alike, goes through ToWgs84.
                coordinate = ToWgs84(coordinate);
                bw.Write(coordinate.X);
                bw.Write(coordinate.Y);
                // Point types end here with the type and one converted X/Y pair.
                bufferEsriShape = ms.ToArray();
                return bufferEsriShape;
              }
            default:
              {
                // Envelope
                // Convert coordinate
                coordinate.X = br.ReadDouble();
                coordinate.Y = br.ReadDouble();
                // Both leading pairs of a non-point shape are converted to WGS84 before the body
                // is read.
                coordinate = ToWgs84(coordinate);
                bw.Write(coordinate.X);
                bw.Write(coordinate.Y);

                // Convert coordinate
                coordinate.X = br.ReadDouble();
                coordinate.Y = br.ReadDouble();
                coordinate = ToWgs84(coordinate);
                bw.Write(coordinate.X);
                bw.Write(coordinate.Y);
              }
              break;
          }

          switch (shapeType)
          {
            case ShapeType.Polyline:
            case ShapeType.Polygon:
            case ShapeType.PolylineM:
            case ShapeType.PolygonM:
            case ShapeType.PolylineZ:
            case ShapeType.PolygonZ:
            case ShapeType.PolylineZM:
            case ShapeType.PolygonZM:
              {
                int partCount = br.ReadInt32();
                int pointCount = br.ReadInt32();
                bw.Write(partCount);
                bw.Write(pointCount);
                // Part start indices are copied unchanged. Only the point pairs that follow them
                // are converted.
                for (int i = 0; i < partCount; i++)
                {
                  // Part
                  bw.Write(br.ReadInt32());
                }

                for (int i = 0; i < pointCount; i++)
                {
                  // Convert coordinate
                  coordinate.X = br.ReadDouble();
                  coordinate.Y = br.ReadDouble();
                  coordinate = ToWgs84(coordinate);
                  bw.Write(coordinate.X);
                  bw.Write(coordinate.Y);
                }
              }
              break;
            case ShapeType.Multipoint:
            case ShapeType.MultipointZ:
            case ShapeType.MultipointM:
            case ShapeType.MultipointZM:
              {
                int pointCount = br.ReadInt32();
                // The multipoint count is copied, and then that many pairs are converted.
                bw.Write(pointCount);
                for (int i = 0; i < pointCount; i++)
                {
                  // Convert coordinate
                  coordinate.X = br.ReadDouble();
                  coordinate.Y = br.ReadDouble();
                  coordinate = ToWgs84(coordinate);
                  bw.Write(coordinate.X);
                  bw.Write(coordinate.Y);
                }
              }
              break;
            default:
              {
                // Unsupported types throw after their first four doubles have been consumed.
                throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_UnsupportedShapeType);
              }
          }
        }
        finally
        {
          br.Close();
          bw.Close();
        }
        // Taken after the finally block has closed ms, which ToArray allows.
        bufferEsriShape = ms.ToArray();
      }
      return bufferEsriShape;
    }
    #endregion

    #region IDisposable Members
    public void Dispose()
    {
      // Releases resources now and suppresses the finalizer, whose Dispose(false) path frees
      // nothing anyway.
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
      {
        // Disposes the WGS84 converter and clears the field, so a second Dispose finds nothing to
        // release.
        if (_wgs84Converter != null)
        {
          _wgs84Converter.Dispose();
        }
        _wgs84Converter = null;
        // After this, PeCoordsys is null, so members that call methods on it, such as
        // IsAProjectedCoordinateSystem or the notation methods, throw NullReferenceException.
        if (PeCoordsys != null)
        {
          PeCoordsys.Delete();
          _coordsys = null;
        }
      }
    }
    #endregion
  }
}
