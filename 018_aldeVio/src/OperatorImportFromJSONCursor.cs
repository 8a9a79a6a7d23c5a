/*
 * Turns a stream of JSON strings into geometry objects, one per string, either for a fixed
 * requested geometry type or for an unknown type inferred from the keys present. Next pulls a
 * string from the input cursor, records its ID, resets one reused JSONParser onto it and hands the
 * parser to the matching ImportMap method. Each ImportMap method walks the top-level object key by
 * key and then builds a point, envelope, polygon, polyline or multipoint. The multi-vertex shapes
 * delegate their coordinate arrays to ImportFromJSONMultiPath or ImportFromJSONMultiPoint, which
 * return vertex streams, value ranges and a 2D extent through ref parameters for the caller to
 * attach afterwards. Spatial reference objects are read by ImportFromJSONSpatialReference.
 */
using System;

namespace aldeVio
{
	/// <summary>
	/// A GeometryCursor over the input strings; each Next call consumes exactly one string from the
	/// source cursor, so geometry IDs follow that cursor's string IDs.
	/// </summary>
	class OperatorImportFromJSONCursor : GeometryCursor
	{
		#region Constructor
		/// <summary>
		/// Only stores its arguments and creates the parser; no string is read until Next. m_index
		/// starts at -1, so GetGeometryID reports -1 before the first Next call.
		/// </summary>
		public OperatorImportFromJSONCursor(int importFlags,
			Geometry.GeometryType type, StringCursor strings,
			ProgressTracker progressTracker)
		{
			m_index = -1;
			// A null string cursor is rejected with invalid_argument; when
			// GeometryException.m_assertOnException is set, a debug assertion fires first.
			if (strings == null)
			{
				if (GeometryException.m_assertOnException)
					System.Diagnostics.Debug.Assert(false);

				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			m_importFlags = importFlags;
			m_type = type;
			m_inputStrings = strings;
			// One parser instance serves every string; Next calls ResetParser on it with each new
			// string before any import method sees it.
			m_jsonParser = new JSONParser();
		}
		#endregion
		#region Methods
		/// <summary>
		/// Returns null once the input cursor yields null, for a requested type with no case below,
		/// and when the object has no key that selects a shape, because each branch returns a local
		/// that starts null. Malformed coordinate arrays make the nested readers throw
		/// GeometryException, which propagates out of Next.
		/// </summary>
		public override Geometry Next()
		{
			Geometry ret = null;

			var jsonString = m_inputStrings.Next();
			if (jsonString != null)
			{
				// The ID is taken right after the string is read, so GetGeometryID matches the
				// string just parsed; once the input is exhausted the previous ID is kept.
				m_index = m_inputStrings.GetStringID();
				m_jsonParser.ResetParser(jsonString);

				switch (m_type)
				{
					// enumUnknown lets the keys decide the shape: rings, paths, points, x/y/z, or
					// envelope bounds.
					case Geometry.GeometryType.enumUnknown:
						{
							Geometry geometry = null;
							SpatialReference spatialReference = null;
							// true, false means geometry keys are imported while a
							// spatialreference key is skipped like any unknown key, so
							// spatialReference stays null here.
							ImportMapGeometryFromJSON(m_importFlags, m_jsonParser, ref geometry, ref spatialReference, true, false);
							ret = geometry;
						}
						break;
					case Geometry.GeometryType.enumMultiPoint:
						{
							Geometry multipoint = null;
							SpatialReference spatialReference = null;
							ImportMapMultiPointFromJSON(m_importFlags, m_jsonParser, ref multipoint, ref spatialReference, true, false);
							ret = multipoint;
						}
						break;
					case Geometry.GeometryType.enumPoint:
						{
							Geometry point = null;
							SpatialReference spatialReference = null;
							ImportMapPointFromJSON(m_importFlags, m_jsonParser, ref point, ref spatialReference, true, false);
							ret = point;
						}
						break;
					case Geometry.GeometryType.enumPolygon:
						{
							Geometry polygon = null;
							SpatialReference spatialReference = null;
							ImportMapPolygonFromJSON(m_importFlags, m_jsonParser, ref polygon, ref spatialReference, true, false);
							ret = polygon;
						}
						break;
					case Geometry.GeometryType.enumPolyline:
						{
							Geometry polyline = null;
							SpatialReference spatialReference = null;
							ImportMapPolylineFromJSON(m_importFlags, m_jsonParser, ref polyline, ref spatialReference, true, false);
							ret = polyline;
						}
						break;
					case Geometry.GeometryType.enumEnvelope:
						{
							Geometry envelope = null;
							SpatialReference spatialReference = null;
							ImportMapEnvelopeFromJSON(m_importFlags, m_jsonParser, ref envelope, ref spatialReference, true, false);
							ret = envelope;
						}
						break;
					// Any other geometry type yields null without the object being walked.
					default:
						ret = null;
						break;
				}
			}

			return ret;
		}

		/// <summary>
		/// Returns the string ID of the input that produced the most recent geometry, or -1 before
		/// any Next call.
		/// </summary>
		public override int GetGeometryID()
		{
			return m_index;
		}

		/// <summary>
		/// Reads one top-level object whose shape is inferred from its keys. Keys are matched
		/// case-insensitively against the first characters of the key text, so hasZ and HASZ both
		/// select the hasz branch. Each recognised key is honoured only on its first occurrence; a
		/// repeat no longer matches its branch and is skipped with its value. If no key selects a
		/// shape, geometry is left as passed in.
		/// </summary>
		internal static void ImportMapGeometryFromJSON(int importFlags, JSONParser jsonParser, ref Geometry geometry, ref SpatialReference spatialReference,
			bool bImportGeometry, bool bImportSpatialReference)
		{
			var hasZValue = false;
			var hasMValue = false;
			AttributeStreamOfDbl pzs = null;
			AttributeStreamOfDbl pms = null;
			// Filled by the nested array readers: zRange and mRange receive value ranges and env
			// the 2D extent, which starts empty so a geometry without vertices keeps an empty
			// extent.
			Envelope1D zRange = new Envelope1D();
			Envelope1D mRange = new Envelope1D();
			Envelope2D env = new Envelope2D(); env.SetEmpty();

			// All parameters are assumed to be uninitialized. Exception should
			// be thrown in case the data can not be imported successfully,
			// maintaining the integrity.
			bool bHasZ = false;
			// Each b flag records that its key has been seen, so only the first occurrence of a
			// key is parsed.
			bool bHasM = false;
			bool bRings = false;
			bool bPaths = false;
			bool bPoints = false;
			bool bSpatialReference = false;
			bool bX = false;
			bool bY = false;
			bool bZ = false;
			bool bM = false;

			bool bXMin = false;
			bool bYMin = false;
			bool bXMax = false;
			bool bYMax = false;
			bool bZMin = false;
			bool bZMax = false;
			bool bMMin = false;
			bool bMMax = false;

			// NaN marks a value that was never supplied; post processing tests for it to decide
			// which values are usable.
			double x = NumberUtils.NaN(), y = NumberUtils.NaN(), z = NumberUtils.NaN(), m = NumberUtils.NaN();
			double xmin = NumberUtils.NaN(), ymin = NumberUtils.NaN(),
				xmax = NumberUtils.NaN(), ymax = NumberUtils.NaN(),
				zmin = NumberUtils.NaN(), zmax = NumberUtils.NaN(),
				mmin = NumberUtils.NaN(), mmax = NumberUtils.NaN();

			string jsonString = jsonParser.JSONString();

			// The first token after the current one is treated as the first key, so the parser
			// must sit on the object's opening brace; an empty object yields the closing brace
			// here and nothing is built.
			if (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT)
			{
				do
				{
					// Start of the current key text in the source string; the String.Compare calls
					// below test the key in place instead of extracting it.
					var nIndex = jsonParser.CurrentTokenStartIndex();
					if (bImportSpatialReference &&
						!bSpatialReference &&
						String.Compare(jsonString, nIndex, "spatialreference", 0,
						16, true) == 0)
					{
						bSpatialReference = true;
						// A value that is not an object is not handed to the spatial reference
						// reader and leaves spatialReference unchanged.
						if (jsonParser.NextToken() == JSONParser.JSONToken.START_OBJECT)
						{
							spatialReference = ImportFromJSONSpatialReference(jsonParser);
						}
					}
					else if (bImportGeometry)
					{
						if (!bHasZ && String.Compare(jsonString, nIndex, "hasz", 0,
							4, true) == 0)
						{
							bHasZ = true;
							jsonParser.NextToken();
							// Any value other than the literal true, including false, null or a
							// number, leaves the flag false.
							hasZValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bHasM && String.Compare(jsonString, nIndex, "hasm", 0,
							4, true) == 0)
						{
							bHasM = true;
							jsonParser.NextToken();
							hasMValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bRings && String.Compare(jsonString, nIndex, "rings", 0, 5, true) == 0)
						{
							bRings = true;
							jsonParser.NextToken();
							// The rings value must be an array or the reader throws. The reader
							// fills pzs, pms, both ranges and env by reference; they are attached
							// only after the whole object has been read, because hasZ and hasM may
							// appear after the coordinates.
							geometry = ImportFromJSONMultiPath(true,
								importFlags, jsonParser, ref pzs, ref pms,
								ref zRange, ref mRange, ref env) as Polygon;
						}
						else if (!bPaths && String.Compare(jsonString, nIndex, "paths", 0,
							5, true) == 0)
						{
							bPaths = true;
							jsonParser.NextToken();
							// Same reader as for rings with bPolygon false, so a Polyline is built
							// and a closing vertex equal to the first is kept.
							geometry = ImportFromJSONMultiPath(false,
								importFlags, jsonParser, ref pzs, ref pms,
								ref zRange, ref mRange, ref env) as Polyline;
						}
						else if (!bPoints && String.Compare(jsonString, nIndex, "points", 0,
							6, true) == 0)
						{
							bPoints = true;
							jsonParser.NextToken();
							// Points go through the multipoint reader, which fills the same ref
							// outputs as the path reader.
							geometry = ImportFromJSONMultiPoint(importFlags,
								jsonParser, ref pzs, ref pms, ref zRange, ref mRange,
								ref env) as MultiPoint;
						}
						else if (!bX && String.Compare(jsonString, nIndex, "x\"", 0,
							2, true) == 0)
						{
							// Comparing x followed by a quote character, rather than x alone,
							// keeps keys such as xmin, whose second character is m, out of this
							// branch; the y, z and m branches work the same way.
							bX = true;
							jsonParser.NextToken();
							x = jsonParser.CurrentValueAsDouble();
						}
						else if (!bY && String.Compare(jsonString, nIndex, "y\"", 0,
							2, true) == 0)
						{
							bY = true;
							jsonParser.NextToken();
							y = jsonParser.CurrentValueAsDouble();
						}
						else if (!bZ && String.Compare(jsonString, nIndex, "z\"", 0,
							2, true) == 0)
						{
							bZ = true;
							jsonParser.NextToken();
							z = jsonParser.CurrentValueAsDouble();
						}
						else if (!bM && String.Compare(jsonString, nIndex, "m\"", 0,
							2, true) == 0)
						{
							bM = true;
							jsonParser.NextToken();
							m = jsonParser.CurrentValueAsDouble();
						}
						else if (!bXMin && String.Compare(jsonString, nIndex, "xmin", 0,
							4, true) == 0)
						{
							// Envelope bounds are collected independently; whether they form an
							// envelope is decided after the loop.
							bXMin = true;
							jsonParser.NextToken();
							xmin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bYMin && String.Compare(jsonString, nIndex, "ymin", 0,
							4, true) == 0)
						{
							bYMin = true;
							jsonParser.NextToken();
							ymin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bXMax && String.Compare(jsonString, nIndex, "xmax", 0,
							4, true) == 0)
						{
							bXMax = true;
							jsonParser.NextToken();
							xmax = jsonParser.CurrentValueAsDouble();
						}
						else if (!bYMax && String.Compare(jsonString, nIndex, "ymax", 0,
							4, true) == 0)
						{
							bYMax = true;
							jsonParser.NextToken();
							ymax = jsonParser.CurrentValueAsDouble();
						}
						else if (!bZMin && String.Compare(jsonString, nIndex, "zmin", 0,
							4, true) == 0)
						{
							bZMin = true;
							jsonParser.NextToken();
							zmin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bZMax && String.Compare(jsonString, nIndex, "zmax", 0,
							4, true) == 0)
						{
							bZMax = true;
							jsonParser.NextToken();
							zmax = jsonParser.CurrentValueAsDouble();
						}
						else if (!bMMin && String.Compare(jsonString, nIndex, "mmin", 0,
							4, true) == 0)
						{
							bMMin = true;
							jsonParser.NextToken();
							mmin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bMMax && String.Compare(jsonString, nIndex, "mmax", 0,
							4, true) == 0)
						{
							bMMax = true;
							jsonParser.NextToken();
							mmax = jsonParser.CurrentValueAsDouble();
						}
						else
						{
							// Unknown key: step onto its value and skip it with any nested
							// content, so the loop's NextToken lands on the next key instead of
							// inside the value.
							jsonParser.NextToken();
							jsonParser.SkipChildren();
						}
					}
					else
					{
						// With bImportGeometry false, every key other than a wanted
						// spatialreference is skipped the same way.
						jsonParser.NextToken();
						jsonParser.SkipChildren();
					}
				} while (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT);

				// Post processing. The value of coordinates have to be
				// parsed before geometry is constructed.
				if (!bRings && !bPaths && !bPoints)
				{
					// An x, y or z key makes a point; an m key alone does not. Example: {x: 5}
					// leaves y NaN, so x is reset to NaN as well and the point has both
					// coordinates NaN.
					if (bX || bY || bZ)
					{
						if (NumberUtils.IsNaN(y))
							x = NumberUtils.NaN();

						Point point = new Point(x, y);
						// Z and M are written only when their key was seen.
						if (bZ)
							point.SetAttribute(VertexDescription.Semantics.Z, 0, z);

						if (bM)
							point.SetAttribute(VertexDescription.Semantics.M, 0, m);

						geometry = point;
					}
					else if (bXMin || bYMin || bXMax || bYMax || bZMin ||
						bZMax || bMMin || bMMax)
					{
						// The 2D bounds are usable only when all four exist; if ymin, xmax or ymax
						// is NaN, xmin is forced to NaN too. Example: xmin 1, ymin 2, xmax 3 with
						// no ymax gives xmin NaN.
						if (NumberUtils.IsNaN(ymin) || NumberUtils.IsNaN(xmax) ||
							NumberUtils.IsNaN(ymax))
							xmin = NumberUtils.NaN();

						// Use the ctor version that preserves NaNs
						Envelope envelope = new Envelope(xmin, ymin, xmax, ymax);
						// A Z or M interval needs both ends; a lone zmin or mmax is dropped.
						if (bZMin && bZMax)
						{
							envelope.SetInterval(
								VertexDescription.Semantics.Z, 0, zmin, zmax);
						}

						if (bMMin && bMMax)
						{
							envelope.SetInterval(
								VertexDescription.Semantics.M, 0, mmin, mmax);
						}

						geometry = envelope;
					}
				}
				else
				{
					// Reached when rings, paths or points was seen; the readers always return a
					// new multipath or multipoint of the cast type, so geometry is set.
					System.Diagnostics.Debug.Assert(geometry != null);

					// The 2D extent gathered by the reader is wrapped in an Envelope and installed
					// on the implementation object; Z and M intervals are then added to that same
					// Envelope below.
					MultiVertexGeometryImpl multi_vertex_geometry_impl = (MultiVertexGeometryImpl)geometry._GetImpl();
					Envelope geometryEnvelope = new Envelope();
					geometryEnvelope.SetEnvelope(env);
					multi_vertex_geometry_impl.SetEnvelope(geometryEnvelope);

					// With hasZ true, the stream of third values becomes Z with its range. If no
					// vertex carried a third value, or fewer than two vertices were read, pzs is
					// null and the attribute is added without a stream. Third or fourth values
					// read while neither flag is true are never attached.
					if (hasZValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.Z);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.Z);

						if (pzs != null)
						{
							multi_vertex_geometry_impl.SetAttributeStreamRef(
								VertexDescription.Semantics.Z, pzs);
							geometryEnvelope.SetInterval(
								VertexDescription.Semantics.Z, 0, zRange.vmin, zRange.vmax);
						}
					}

					// The M source depends on hasZ: with M only, each vertex is x, y, m, so the
					// third-value stream pzs and zRange serve as M. Example: hasM true without
					// hasZ and vertices [1,2,7], [3,4,8] give M values 7 and 8 and an M interval
					// of 7 to 8. With both flags, M comes from the fourth values in pms.
					if (hasMValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.M);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.M);

						if (!hasZValue)
						{
							if (pzs != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pzs);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, zRange.vmin, zRange.vmax);
							}
						}
						else
						{
							if (pms != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pms);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, mRange.vmin, mRange.vmax);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Polygon-only variant of the general importer: only hasz, hasm and rings are recognised,
		/// and point or envelope keys are skipped. geometry is untouched unless a rings key is
		/// found.
		/// </summary>
		internal static void ImportMapPolygonFromJSON(int importFlags, JSONParser jsonParser, ref Geometry geometry, ref SpatialReference spatialReference,
			bool bImportGeometry, bool bImportSpatialReference)
		{
			var hasZValue = false;
			var hasMValue = false;

			AttributeStreamOfDbl pzs = null;
			AttributeStreamOfDbl pms = null;
			Envelope1D zRange = new Envelope1D();
			Envelope1D mRange = new Envelope1D();
			Envelope2D env = new Envelope2D(); env.SetEmpty();

			// All parameters are assumed to be uninitialized. Exception should
			// be thrown in case the data can not be imported successfully,
			// maintaining the integrity.
			bool bHasZ = false;
			bool bHasM = false;
			bool bRings = false;
			bool bSpatialReference = false;

			string jsonString = jsonParser.JSONString();

			if (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT)
			{
				do
				{
					var nIndex = jsonParser.CurrentTokenStartIndex();
					if (bImportSpatialReference &&
						!bSpatialReference &&
						String.Compare(jsonString, nIndex, "spatialreference", 0,
						16, true) == 0)
					{
						bSpatialReference = true;
						if (jsonParser.NextToken() == JSONParser.JSONToken.START_OBJECT)
						{
							spatialReference = ImportFromJSONSpatialReference(jsonParser);
						}
					}
					else if (bImportGeometry)
					{
						if (!bHasZ && String.Compare(jsonString, nIndex, "hasz", 0,
							4, true) == 0)
						{
							bHasZ = true;
							jsonParser.NextToken();
							hasZValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bHasM && String.Compare(jsonString, nIndex, "hasm", 0,
							4, true) == 0)
						{
							bHasM = true;
							jsonParser.NextToken();
							hasMValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bRings && String.Compare(jsonString, nIndex, "rings", 0, 5, true) == 0)
						{
							// A second rings key is skipped, so only the first ring set is
							// imported.
							bRings = true;
							jsonParser.NextToken();
							geometry = ImportFromJSONMultiPath(true,
								importFlags, jsonParser, ref pzs, ref pms,
								ref zRange, ref mRange, ref env) as Polygon;
						}
						else
						{
							jsonParser.NextToken();
							jsonParser.SkipChildren();
						}
					}
					else
					{
						jsonParser.NextToken();
						jsonParser.SkipChildren();
					}
				}
				while (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT);

				// Post processing. The value of coordinates have to be
				// parsed before geometry is constructed.
				if (bRings)
				{
					// Z and M are attached by the same rules as in the general importer, including
					// reading M from the third values when only hasM is true.
					System.Diagnostics.Debug.Assert(geometry != null);

					MultiVertexGeometryImpl multi_vertex_geometry_impl = (MultiVertexGeometryImpl)geometry._GetImpl();
					Envelope geometryEnvelope = new Envelope();
					geometryEnvelope.SetEnvelope(env);
					multi_vertex_geometry_impl.SetEnvelope(geometryEnvelope);

					if (hasZValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.Z);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.Z);

						if (pzs != null)
						{
							multi_vertex_geometry_impl.SetAttributeStreamRef(
								VertexDescription.Semantics.Z, pzs);
							geometryEnvelope.SetInterval(
								VertexDescription.Semantics.Z, 0, zRange.vmin, zRange.vmax);
						}
					}

					if (hasMValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.M);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.M);

						if (!hasZValue)
						{
							if (pzs != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pzs);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, zRange.vmin, zRange.vmax);
							}
						}
						else
						{
							if (pms != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pms);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, mRange.vmin, mRange.vmax);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Polyline-only variant: recognises hasz, hasm and paths and builds a Polyline through the
		/// shared multipath reader with bPolygon false, so a path ending on its first vertex keeps
		/// that closing vertex.
		/// </summary>
		internal static void ImportMapPolylineFromJSON(int importFlags, JSONParser jsonParser, ref Geometry geometry, ref SpatialReference spatialReference,
			bool bImportGeometry, bool bImportSpatialReference)
		{
			var hasZValue = false;
			var hasMValue = false;

			AttributeStreamOfDbl pzs = null;
			AttributeStreamOfDbl pms = null;
			Envelope1D zRange = new Envelope1D();
			Envelope1D mRange = new Envelope1D();
			Envelope2D env = new Envelope2D(); env.SetEmpty();

			// All parameters are assumed to be uninitialized. Exception should
			// be thrown in case the data can not be imported successfully,
			// maintaining the integrity.
			bool bHasZ = false;
			bool bHasM = false;
			bool bPaths = false;
			bool bSpatialReference = false;

			string jsonString = jsonParser.JSONString();

			if (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT)
			{
				do
				{
					var nIndex = jsonParser.CurrentTokenStartIndex();
					if (bImportSpatialReference &&
						!bSpatialReference && String.Compare(jsonString, nIndex,
						"spatialreference", 0, 16, true) == 0)
					{
						bSpatialReference = true;
						if (jsonParser.NextToken() == JSONParser.JSONToken.START_OBJECT)
						{
							spatialReference = ImportFromJSONSpatialReference(jsonParser);
						}
					}
					else if (bImportGeometry)
					{
						if (!bHasZ && String.Compare(jsonString, nIndex, "hasz", 0,
							4, true) == 0)
						{
							bHasZ = true;
							jsonParser.NextToken();
							hasZValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bHasM && String.Compare(jsonString, nIndex, "hasm", 0,
							4, true) == 0)
						{
							bHasM = true;
							jsonParser.NextToken();
							hasMValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bPaths && String.Compare(jsonString, nIndex, "paths", 0, 5, true) == 0)
						{
							bPaths = true;
							jsonParser.NextToken();
							// paths must hold an array of arrays of coordinate arrays, otherwise
							// GeometryException is thrown.
							geometry = ImportFromJSONMultiPath(false,
								importFlags, jsonParser, ref pzs, ref pms,
								ref zRange, ref mRange, ref env) as Polyline;
						}
						else
						{
							jsonParser.NextToken();
							jsonParser.SkipChildren();
						}
					}
					else
					{
						jsonParser.NextToken();
						jsonParser.SkipChildren();
					}
				}
				while (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT);

				// Post processing. The value of coordinates have to be
				// parsed before geometry is constructed.
				if (bPaths)
				{
					System.Diagnostics.Debug.Assert(geometry != null);

					MultiVertexGeometryImpl multi_vertex_geometry_impl = (MultiVertexGeometryImpl)geometry._GetImpl();
					Envelope geometryEnvelope = new Envelope();
					geometryEnvelope.SetEnvelope(env);
					multi_vertex_geometry_impl.SetEnvelope(geometryEnvelope);

					if (hasZValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.Z);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.Z);

						if (pzs != null)
						{
							multi_vertex_geometry_impl.SetAttributeStreamRef(
								VertexDescription.Semantics.Z, pzs);
							geometryEnvelope.SetInterval(
								VertexDescription.Semantics.Z, 0, zRange.vmin, zRange.vmax);
						}
					}

					if (hasMValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.M);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.M);

						if (!hasZValue)
						{
							if (pzs != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pzs);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, zRange.vmin, zRange.vmax);
							}
						}
						else
						{
							if (pms != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pms);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, mRange.vmin, mRange.vmax);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Multipoint-only variant: recognises hasz, hasm and points, where points holds coordinate
		/// arrays directly, with no path level between.
		/// </summary>
		internal static void ImportMapMultiPointFromJSON(int importFlags, JSONParser jsonParser, ref Geometry geometry, ref SpatialReference spatialReference,
			bool bImportGeometry, bool bImportSpatialReference)
		{
			var hasZValue = false;
			var hasMValue = false;

			AttributeStreamOfDbl pzs = null;
			AttributeStreamOfDbl pms = null;
			Envelope1D zRange = new Envelope1D();
			Envelope1D mRange = new Envelope1D();
			Envelope2D env = new Envelope2D(); env.SetEmpty();

			// All parameters are assumed to be uninitialized. Exception should
			// be thrown in case the data can not be imported successfully,
			// maintaining the integrity.
			bool bHasZ = false;
			bool bHasM = false;
			bool bPoints = false;
			bool bSpatialReference = false;

			string jsonString = jsonParser.JSONString();

			if (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT)
			{
				do
				{
					var nIndex = jsonParser.CurrentTokenStartIndex();
					if (bImportSpatialReference &&
						!bSpatialReference && String.Compare(jsonString, nIndex,
						"spatialreference", 0, 16, true) == 0)
					{
						bSpatialReference = true;
						if (jsonParser.NextToken() == JSONParser.JSONToken.START_OBJECT)
						{
							spatialReference = ImportFromJSONSpatialReference(jsonParser);
						}
					}
					else if (bImportGeometry)
					{
						if (!bHasZ && String.Compare(jsonString, nIndex, "hasz", 0,
							4, true) == 0)
						{
							bHasZ = true;
							jsonParser.NextToken();
							hasZValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bHasM && String.Compare(jsonString, nIndex, "hasm", 0,
							4, true) == 0)
						{
							bHasM = true;
							jsonParser.NextToken();
							hasMValue = jsonParser.CurrentToken() == JSONParser.JSONToken.VALUE_TRUE;
						}
						else if (!bPoints && String.Compare(jsonString, nIndex, "points", 0, 6, true) == 0)
						{
							bPoints = true;
							jsonParser.NextToken();
							// The multipoint reader skips empty [] entries and, unlike the path
							// reader, never drops or duplicates vertices.
							geometry = ImportFromJSONMultiPoint(importFlags,
								jsonParser, ref pzs, ref pms, ref zRange, ref mRange,
								ref env) as MultiPoint;
						}
						else
						{
							jsonParser.NextToken();
							jsonParser.SkipChildren();
						}
					}
					else
					{
						jsonParser.NextToken();
						jsonParser.SkipChildren();
					}
				}
				while (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT);

				// Post processing. The value of coordinates have to be
				// parsed before geometry is constructed.
				if (bPoints)
				{
					System.Diagnostics.Debug.Assert(geometry != null);

					MultiVertexGeometryImpl multi_vertex_geometry_impl = (MultiVertexGeometryImpl)geometry._GetImpl();
					Envelope geometryEnvelope = new Envelope();
					geometryEnvelope.SetEnvelope(env);
					multi_vertex_geometry_impl.SetEnvelope(geometryEnvelope);

					if (hasZValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.Z);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.Z);

						if (pzs != null)
						{
							multi_vertex_geometry_impl.SetAttributeStreamRef(
								VertexDescription.Semantics.Z, pzs);
							geometryEnvelope.SetInterval(
								VertexDescription.Semantics.Z, 0, zRange.vmin, zRange.vmax);
						}
					}

					if (hasMValue)
					{
						geometry.AddAttribute(VertexDescription.Semantics.M);
						geometryEnvelope.AddAttribute(VertexDescription.Semantics.M);

						if (!hasZValue)
						{
							if (pzs != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pzs);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, zRange.vmin, zRange.vmax);
							}
						}
						else
						{
							if (pms != null)
							{
								multi_vertex_geometry_impl.SetAttributeStreamRef(
									VertexDescription.Semantics.M, pms);
								geometryEnvelope.SetInterval(
									VertexDescription.Semantics.M, 0, mRange.vmin, mRange.vmax);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Point-only variant reading x, y, z and m. geometry is set when x, y or z was present; m
		/// alone leaves it untouched. A NaN y forces a NaN x, as in the general importer.
		/// </summary>
		internal static void ImportMapPointFromJSON(int importFlags, JSONParser jsonParser, ref Geometry geometry, ref SpatialReference spatialReference,
			bool bImportGeometry, bool bImportSpatialReference)
		{
			// All parameters are assumed to be uninitialized. Exception should
			// be thrown in case the data can not be imported successfully,
			// maintaining the integrity.
			bool bX = false;
			bool bY = false;
			bool bZ = false;
			bool bM = false;
			bool bSpatialReference = false;

			// dX and dY start as NaN so that a missing coordinate stays NaN in the built point.
			double dY = NumberUtils.NaN(), dX = NumberUtils.NaN(), dZ = NumberUtils.NaN(), dM = NumberUtils.NaN();

			string jsonString = jsonParser.JSONString();

			if (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT)
			{
				do
				{
					var nIndex = jsonParser.CurrentTokenStartIndex();
					if (bImportSpatialReference &&
						!bSpatialReference && String.Compare(jsonString, nIndex,
						"spatialreference", 0, 16, true) == 0)
					{
						bSpatialReference = true;
						if (jsonParser.NextToken() == JSONParser.JSONToken.START_OBJECT)
						{
							spatialReference = ImportFromJSONSpatialReference(jsonParser);
						}
					}
					else if (bImportGeometry)
					{
						if (!bX && String.Compare(jsonString, nIndex, "x\"", 0,
							2, true) == 0)
						{
							bX = true;
							jsonParser.NextToken();
							dX = jsonParser.CurrentValueAsDouble();
						}
						else if (!bY && String.Compare(jsonString, nIndex, "y\"", 0,
							2, true) == 0)
						{
							bY = true;
							jsonParser.NextToken();
							dY = jsonParser.CurrentValueAsDouble();
						}
						else if (!bZ && String.Compare(jsonString, nIndex, "z\"", 0,
							2, true) == 0)
						{
							bZ = true;
							jsonParser.NextToken();
							dZ = jsonParser.CurrentValueAsDouble();
						}
						else if (!bM && String.Compare(jsonString, nIndex, "m\"", 0,
							2, true) == 0)
						{
							bM = true;
							jsonParser.NextToken();
							dM = jsonParser.CurrentValueAsDouble();
						}
						else
						{
							jsonParser.NextToken();
							jsonParser.SkipChildren();
						}
					}
					else
					{
						jsonParser.NextToken();
						jsonParser.SkipChildren();
					}
				}
				while (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT);

				// Post processing. The value of coordinates have to be
				// parsed before geometry is constructed.
				if (bX || bY || bZ)
				{
					if (NumberUtils.IsNaN(dY))
						dX = NumberUtils.NaN();

					Point point = new Point(dX, dY);
					if (bZ)
						point.SetAttribute(VertexDescription.Semantics.Z, 0, dZ);

					if (bM)
						point.SetAttribute(VertexDescription.Semantics.M, 0, dM);

					geometry = point;
				}
			}
		}

		/// <summary>
		/// Envelope-only variant reading the eight bound keys. Any one bound key produces an
		/// envelope, but the 2D part is usable only with all four 2D values; otherwise dXMin
		/// becomes NaN.
		/// </summary>
		internal static void ImportMapEnvelopeFromJSON(int importFlags, JSONParser jsonParser, ref Geometry geometry, ref SpatialReference spatialReference,
			bool bImportGeometry, bool bImportSpatialReference)
		{
			// All parameters are assumed to be uninitialized. Exception should
			// be thrown in case the data can not be imported successfully,
			// maintaining the integrity.
			bool bXMin = false;
			bool bYMin = false;
			bool bXMax = false;
			bool bYMax = false;
			bool bZMin = false;
			bool bZMax = false;
			bool bMMin = false;
			bool bMMax = false;
			bool bSpatialReference = false;

			double dXMin = NumberUtils.NaN(), dYMin = NumberUtils.NaN(), dXMax = NumberUtils.NaN(), dYMax = NumberUtils.NaN(),
				dZMin = NumberUtils.NaN(), dZMax = NumberUtils.NaN(), dMMin = NumberUtils.NaN(),
				dMMax = NumberUtils.NaN();

			string jsonString = jsonParser.JSONString();

			if (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT)
			{
				do
				{
					var nIndex = jsonParser.CurrentTokenStartIndex();
					if (bImportSpatialReference &&
						!bSpatialReference && String.Compare(jsonString, nIndex,
						"spatialreference", 0, 16, true) == 0)
					{
						bSpatialReference = true;
						if (jsonParser.NextToken() == JSONParser.JSONToken.START_OBJECT)
						{
							spatialReference = ImportFromJSONSpatialReference(jsonParser);
						}
					}
					else if (bImportGeometry)
					{
						if (!bXMin && String.Compare(jsonString, nIndex, "xmin", 0,
							4, true) == 0)
						{
							bXMin = true;
							jsonParser.NextToken();
							dXMin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bYMin && String.Compare(jsonString, nIndex, "ymin", 0,
							4, true) == 0)
						{
							bYMin = true;
							jsonParser.NextToken();
							dYMin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bXMax && String.Compare(jsonString, nIndex, "xmax", 0,
							4, true) == 0)
						{
							bXMax = true;
							jsonParser.NextToken();
							dXMax = jsonParser.CurrentValueAsDouble();
						}
						else if (!bYMax && String.Compare(jsonString, nIndex, "ymax", 0,
							4, true) == 0)
						{
							bYMax = true;
							jsonParser.NextToken();
							dYMax = jsonParser.CurrentValueAsDouble();
						}
						else if (!bZMin && String.Compare(jsonString, nIndex, "zmin", 0,
							4, true) == 0)
						{
							bZMin = true;
							jsonParser.NextToken();
							dZMin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bZMax && String.Compare(jsonString, nIndex, "zmax", 0,
							4, true) == 0)
						{
							bZMax = true;
							jsonParser.NextToken();
							dZMax = jsonParser.CurrentValueAsDouble();
						}
						else if (!bMMin && String.Compare(jsonString, nIndex, "mmin", 0,
							4, true) == 0)
						{
							bMMin = true;
							jsonParser.NextToken();
							dMMin = jsonParser.CurrentValueAsDouble();
						}
						else if (!bMMax && String.Compare(jsonString, nIndex, "mmax", 0,
							4, true) == 0)
						{
							bMMax = true;
							jsonParser.NextToken();
							dMMax = jsonParser.CurrentValueAsDouble();
						}
						else
						{
							jsonParser.NextToken();
							jsonParser.SkipChildren();
						}
					}
					else
					{
						jsonParser.NextToken();
						jsonParser.SkipChildren();
					}
				}
				while (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT);

				// Post processing. The value of coordinates have to be
				// parsed before geometry is constructed.
				if (bXMin || bYMin || bXMax || bYMax || bZMin || bZMax ||
					bMMin || bMMax)
				{
					if (NumberUtils.IsNaN(dYMin) || NumberUtils.IsNaN(dXMax) || NumberUtils.IsNaN(dYMax))
						dXMin = NumberUtils.NaN();

					// Use the ctor version that preserves NaNs
					Envelope env = new Envelope(dXMin, dYMin, dXMax, dYMax);
					// Unlike the general importer, the Z interval is passed through Normalize
					// before being attached; both zmin and zmax are required.
					if (bZMin && bZMax) {
						Envelope1D zInterval = new Envelope1D();
						zInterval.vmin = dZMin;
						zInterval.vmax = dZMax;
						zInterval.Normalize();
						env.SetInterval(VertexDescription.Semantics.Z, 0, zInterval);
					}

					// M is handled like Z: both ends are required and the interval is normalised
					// first.
					if (bMMin && bMMax) {
						Envelope1D mInterval = new Envelope1D();
						mInterval.vmin = dMMin;
						mInterval.vmax = dMMax;
						mInterval.Normalize();
						env.SetInterval(VertexDescription.Semantics.M, 0, mInterval);
					}

					geometry = env;
				}
			}
		}

		/// <summary>
		/// Convenience form of ImportMapGeometryFromJSON that imports geometry only and returns it,
		/// or null when the object has no key selecting a shape.
		/// </summary>
		internal static Geometry ImportGeometryFromJSON(int importFlags, JSONParser jsonParser)
		{
			Geometry geometry = null;
			SpatialReference spatialReference = null;
			ImportMapGeometryFromJSON(importFlags, jsonParser, ref geometry,
				ref spatialReference, true, false);

			return geometry;
		}

		/// <summary>
		/// Returns a Polygon, or null when the object has no rings key.
		/// </summary>
		internal static Geometry ImportPolygonFromJSON(int importFlags, JSONParser jsonParser)
		{
			Geometry geometry = null;
			SpatialReference spatialReference = null;
			ImportMapPolygonFromJSON(importFlags, jsonParser, ref geometry,
				ref spatialReference, true, false);

			return geometry;
		}

		/// <summary>
		/// Returns a Polyline, or null when the object has no paths key.
		/// </summary>
		internal static Geometry ImportPolylineFromJSON(int importFlags, JSONParser jsonParser)
		{
			Geometry geometry = null;
			SpatialReference spatialReference = null;
			ImportMapPolylineFromJSON(importFlags, jsonParser, ref geometry,
				ref spatialReference, true, false);

			return geometry;
		}

		/// <summary>
		/// Returns a MultiPoint, or null when the object has no points key.
		/// </summary>
		internal static Geometry ImportMultiPointFromJSON(int importFlags, JSONParser jsonParser)
		{
			Geometry geometry = null;
			SpatialReference spatialReference = null;
			ImportMapMultiPointFromJSON(importFlags, jsonParser, ref geometry,
				ref spatialReference, true, false);

			return geometry;
		}

		/// <summary>
		/// Returns a Point, or null when none of x, y and z is present.
		/// </summary>
		internal static Geometry ImportPointFromJSON(int importFlags, JSONParser jsonParser)
		{
			Geometry geometry = null;
			SpatialReference spatialReference = null;
			ImportMapPointFromJSON(importFlags, jsonParser, ref geometry,
				ref spatialReference, true, false);

			return geometry;
		}

		/// <summary>
		/// Returns an Envelope, or null when no bound key is present.
		/// </summary>
		internal static Geometry ImportEnvelopeFromJSON(int importFlags, JSONParser jsonParser)
		{
			Geometry geometry = null;
			SpatialReference spatialReference = null;
			ImportMapEnvelopeFromJSON(importFlags, jsonParser, ref geometry,
				ref spatialReference, true, false);

			return geometry;
		}
		#endregion
		#region Private methods
		/// <summary>
		/// Reads an array of paths, each an array of coordinate arrays of two to four numbers, into
		/// a new Polygon or Polyline. Vertices enter the multipath as x, y; third and fourth values
		/// are appended to pzs and pms for the caller to attach. With at least two vertices,
		/// envelope, zRange and mRange receive the extents; otherwise pzs and pms are set to null
		/// and the ranges are left as passed in. The parser ends on the outer closing bracket.
		/// </summary>
		internal static Geometry ImportFromJSONMultiPath(bool bPolygon, int importFlags,
			JSONParser jsonParser, ref AttributeStreamOfDbl pzs, ref AttributeStreamOfDbl pms, ref Envelope1D zRange,
			ref Envelope1D mRange,
			ref Envelope2D envelope)
		{
			// The parser must be on the opening bracket of the paths array; anything else is
			// invalid_argument.
			if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_ARRAY)
			{
				if (GeometryException.m_assertOnException)
					System.Diagnostics.Debug.Assert(false);

				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			// Extremes start at the opposite ends of the double range so the first vertex replaces
			// each of them.
			double xmin = double.MaxValue;
			double ymin = double.MaxValue;
			double xmax = double.MinValue;
			double ymax = double.MinValue;
			double mmin = double.MaxValue;
			double zmin = double.MaxValue;
			double mmax = double.MinValue;
			double zmax = double.MinValue;

			MultiPath multi_path;

			if (bPolygon)
				multi_path = new Polygon();
			else
				multi_path = new Polyline();
			// nVerts counts vertices across all paths and doubles as the initial length of a
			// lazily created Z or M stream; pathVerts counts only the current path.
			int nVerts = 0;

			double x, y, z, m;
			// Copy of the current path's first vertex, used to detect a closing duplicate and to
			// pad a single-vertex path.
			double firstX = 0, firstY = 0, firstZ = 0, firstM = 0;
			bool hasZ = false;
			bool hasM = false;

			bool bStartPath;

			// Reading "a double 2D array":
			// [[[1.1, 2.2], ..., [8.8, 9.9]], [[10.1, 20.2], ..., [80.8, 90.9]]]
			//							   x    y    z    v    x    y    z    v
			if (jsonParser.NextToken() != JSONParser.JSONToken.END_ARRAY)
			{
				// array of paths
				do
				{
					// Every element of the outer array must itself be an array.
					if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_ARRAY)
					{
						if (GeometryException.m_assertOnException)
							System.Diagnostics.Debug.Assert(false);

						throw new GeometryException(GeometryException.Reason.invalid_argument);
					}
					// Move past the BRACKET
					if (jsonParser.NextToken() != JSONParser.JSONToken.END_ARRAY)
					{
						// Reached only for a non-empty path; an empty [] contributes nothing, not
						// even a StartPath call.
						bStartPath = true;
						int pathVerts = 0;
						if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY)
						{
							do
							{	// array of one point
								// Each vertex must be an array as well.
								if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_ARRAY)
								{
									if (GeometryException.m_assertOnException)
										System.Diagnostics.Debug.Assert(false);

									throw new GeometryException(GeometryException.Reason.invalid_argument);
								}

								// An empty vertex [] is skipped: the parser moves past its bracket
								// and continue jumps to the loop condition, which tests the
								// current token without advancing, because this loop advances the
								// parser itself.
								if (jsonParser.NextToken() == JSONParser.JSONToken.END_ARRAY)
								{
									// Empty point
									jsonParser.NextToken();
									continue;
								}
								else
								{
									// Read x,y coordinate pair
									x = jsonParser.CurrentValueAsDouble();

									jsonParser.NextToken();
									y = jsonParser.CurrentValueAsDouble();

									// Move to next token: could be ]
									jsonParser.NextToken();
									// A third value is Z, or M when the caller later finds only
									// hasM; a fourth value is M. Any fifth value reaches the throw
									// below.
									if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY)
									{
										z = jsonParser.CurrentValueAsDouble();
										hasZ = true;
										// hasZ stays true for the rest of the call. The stream is
										// created on first use, prefilled with one NaN per vertex
										// already added, so its indices match vertex indices.
										// Example: [1,2], [3,4], then [5,6,9] create two NaNs and
										// append 9, giving NaN, NaN, 9.
										if (pzs == null)
											pzs = (AttributeStreamOfDbl)AttributeStreamBase.CreateDoubleStream(nVerts, double.NaN);

										jsonParser.NextToken();
										if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY)
										{
											m = jsonParser.CurrentValueAsDouble();
											hasM = true;
											if (pms == null)
											{
												// Same padding for M: the stream starts with one NaN
												// per vertex already added.
												pms = (AttributeStreamOfDbl)AttributeStreamBase.CreateDoubleStream(nVerts, double.NaN);
											}
											jsonParser.NextToken();
										}
										else
										{
											m = double.NaN;
										}
									}
									else
									{
										// Once hasZ or hasM is set, later vertices without those
										// values append NaN, keeping each stream as long as the
										// vertex count.
										z = double.NaN;
										m = double.NaN;
									}

									// After at most four values the vertex array must close.
									if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY)
									{
										// unknown state
										if (GeometryException.m_assertOnException)
											System.Diagnostics.Debug.Assert(false);

										throw new GeometryException(GeometryException.Reason.invalid_argument);
									}

									// The first vertex of each path is saved before any skip
									// decision, so the closing check below compares against it.
									if (bStartPath)
									{
										firstX = x;
										firstY = y;
										firstZ = z;
										firstM = m;
									}

									// Move past the end bracket
									jsonParser.NextToken();

									// Polygons may need to remove close duplicates
									if (bPolygon)
									{
										// Remove the closing duplicate at the end of a ring
										if (jsonParser.CurrentToken() == JSONParser.JSONToken.END_ARRAY && pathVerts >= 2)
										{
											// The last vertex of a ring is dropped when it equals
											// the ring's first vertex, with two NaNs counting as
											// equal. Example: [[0,0],[1,0],[1,1],[0,0]] keeps
											// three vertices. With fewer than two vertices already
											// in the path the closing one is kept, so
											// [[0,0],[0,0]] keeps both.
											if ((firstX == x || NumberUtils.IsNaN(firstX) && NumberUtils.IsNaN(x)) &&
												(firstY == y || NumberUtils.IsNaN(firstY) && NumberUtils.IsNaN(y)))
											{
												// Z and M take part only once their stream exists.
												// continue reaches the loop condition with the
												// parser already on the ring's closing bracket, so
												// the path loop ends without adding the duplicate.
												if ((!hasZ || firstZ == z || NumberUtils.IsNaN(firstZ) && NumberUtils.IsNaN(z)) &&
													(!hasM || firstM == m || NumberUtils.IsNaN(firstM) && NumberUtils.IsNaN(m)))
													continue;
											}
										}
									}

									// Add a vertex
									nVerts++;
									pathVerts++;

									if (bStartPath)
									{
										bStartPath = false;
										// StartPath opens a new path at the first kept vertex;
										// later vertices extend it with LineTo. The Z and M
										// appends keep the streams in step with vertex order.
										multi_path.StartPath(x, y);
										if (hasZ)
											pzs.Add(z);

										if (hasM)
											pms.Add(m);
									}
									else
									{
										multi_path.LineTo(x, y);
										if (hasZ)
											pzs.Add(z);

										if (hasM)
											pms.Add(m);
									}

									// Extents use plain comparisons, so NaN coordinates never
									// update a minimum or maximum, and NaN padding in Z or M stays
									// out of the ranges.
									if (x < xmin)
										xmin = x;

									if (x > xmax)
										xmax = x;

									if (y < ymin)
										ymin = y;

									if (y > ymax)
										ymax = y;

									if (hasZ)
									{
										if (z < zmin)
											zmin = z;

										if (z > zmax)
											zmax = z;
									}

									if (hasM)
									{
										if (m < mmin)
											mmin = m;

										if (m > mmax)
											mmax = m;
									}
								}
							} while (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY);

							// If there has been only one point in this path then create zero length segment
							if (pathVerts == 1)
							{
								// A path of one vertex gets a second identical vertex, forming a
								// zero-length segment; this keeps nVerts at zero or at least two,
								// as the assertion below expects.
								multi_path.LineTo(firstX, firstY);
								nVerts++;

								if (hasZ)
									pzs.Add(firstZ);

								if (hasM)
									pms.Add(firstM);
							}
						}
					}
				} while (jsonParser.NextToken() != JSONParser.JSONToken.END_ARRAY);
			}
			System.Diagnostics.Debug.Assert(nVerts == 0 || nVerts >= 2);

			// Ranges are written only when vertices were added; with none, the streams are
			// discarded so the caller attaches nothing and its extent stays empty.
			if (nVerts >= 2)
			{
				envelope.SetCoords(xmin, ymin, xmax, ymax);
				if (hasZ)
					zRange.SetCoords(zmin, zmax);

				if (hasM)
				{
					mRange.vmin = mmin;
					mRange.vmax = mmax;
					mRange.Normalize();
				}
			}
			else
			{
				pzs = null;
				pms = null;
			}

			return multi_path;
		}

		/// <summary>
		/// Reads an array of coordinate arrays into a new MultiPoint, with the same two-to-four
		/// value layout as the path reader and the same lazily created, NaN-padded Z and M streams,
		/// sized from the current point count. The extent and ranges are written only when at least
		/// one point was added. The parser ends on the array's closing bracket.
		/// </summary>
		internal static Geometry ImportFromJSONMultiPoint(int importFlags,
			JSONParser jsonParser, ref AttributeStreamOfDbl pzs, ref AttributeStreamOfDbl pms, ref Envelope1D zRange,
			ref Envelope1D mRange, ref Envelope2D envelope)
		{
			if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_ARRAY)
			{
				if (GeometryException.m_assertOnException)
					System.Diagnostics.Debug.Assert(false);

				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			double xmin = double.MaxValue;
			double ymin = double.MaxValue;
			double xmax = double.MinValue;
			double ymax = double.MinValue;
			double mmin = double.MaxValue;
			double zmin = double.MaxValue;
			double mmax = double.MinValue;
			double zmax = double.MinValue;

			MultiPoint multipoint = new MultiPoint();

			// read "a2dArray": [[1.1, 2.2], ..., [8.8, 9.9]]
			//					 x    y    x    y    z    v    x    y
			double x, y, z, m;
			bool hasZ = false;
			bool hasM = false;
			// Move past the first BRACKET
			if (jsonParser.NextToken() != JSONParser.JSONToken.END_ARRAY)
			{
				do
				{
					// array of one point
					if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_ARRAY)
					{
						if (GeometryException.m_assertOnException)
							System.Diagnostics.Debug.Assert(false);

						throw new GeometryException(GeometryException.Reason.invalid_argument);
					}

					// An empty [] entry is skipped: the loop condition's NextToken moves past its
					// bracket to the next entry or the closing bracket of the outer array. This
					// loop advances in its condition, unlike the path reader.
					if (jsonParser.NextToken() != JSONParser.JSONToken.END_ARRAY)
					{
						x = jsonParser.CurrentValueAsDouble();
						jsonParser.NextToken();
						y = jsonParser.CurrentValueAsDouble();
						jsonParser.NextToken();

						if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY)
						{
							z = jsonParser.CurrentValueAsDouble();
							hasZ = true;
							// Created on the first Z value with one NaN per earlier point.
							// Example: points [1,2] then [3,4,5] give Z values NaN and 5.
							if (pzs == null)
								pzs = (AttributeStreamOfDbl)AttributeStreamBase.CreateDoubleStream(multipoint.GetPointCount(), double.NaN);

							jsonParser.NextToken();
							if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY)
							{
								m = jsonParser.CurrentValueAsDouble();
								hasM = true;
								if (pms == null)
								{
									pms = (AttributeStreamOfDbl)AttributeStreamBase.CreateDoubleStream(multipoint.GetPointCount(), double.NaN);
								}
								jsonParser.NextToken();
							}
							else
							{
								m = double.NaN;
							}
						}
						else
						{
							z = double.NaN;
							m = double.NaN;
						}
						// Anything after the fourth value is invalid_argument.
						if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_ARRAY)
						{
							// unknown state
							if (GeometryException.m_assertOnException)
								System.Diagnostics.Debug.Assert(false);

							throw new GeometryException(GeometryException.Reason.invalid_argument);
						}

						multipoint.Add(x, y);
						if (hasZ)
							pzs.Add(z);
						if (hasM)
							pms.Add(m);

						// NaN coordinates never win these comparisons, so they stay out of the
						// extent.
						if (x < xmin)
							xmin = x;

						if (x > xmax)
							xmax = x;

						if (y < ymin)
							ymin = y;

						if (y > ymax)
							ymax = y;

						if (hasZ)
						{
							if (z < zmin)
								zmin = z;

							if (z > zmax)
								zmax = z;
						}
						if (hasM)
						{
							if (m < mmin)
								mmin = m;

							if (m > mmax)
								mmax = m;
						}
					}
				} while (jsonParser.NextToken() != JSONParser.JSONToken.END_ARRAY);
			}

			// With no points, envelope and both ranges are left as the caller passed them.
			if (multipoint.GetPointCount() > 0)
			{
				envelope.SetCoords(xmin, ymin, xmax, ymax);
				if (hasZ)
					zRange.SetCoords(zmin, zmax);
				if (hasM)
				{
					mRange.vmin = mmin;
					mRange.vmax = mmax;
					mRange.Normalize();
				}
			}
			return multipoint;
		}

		/// <summary>
		/// Reads a spatial reference object whose wkid, latestWkid and wkt keys match
		/// case-insensitively, each only on its first occurrence. A non-empty wkt is tried first,
		/// then a positive latestWkid, then a positive wkid; exceptions from each attempt are
		/// swallowed and the next is tried. Returns null when none succeeds. Example: wkid 10 and
		/// latestWkid 20 without wkt try 20 first and fall back to 10 only if that attempt throws
		/// or gives null.
		/// </summary>
		internal static SpatialReference ImportFromJSONSpatialReference(JSONParser jsonParser)
		{
			// input ptr points to the beginning of spatialreference object
			if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_OBJECT)
			{
				if (GeometryException.m_assertOnException)
					System.Diagnostics.Debug.Assert(false);

				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			SpatialReference spatialReference = null;
			string wkt = null;

			// To increase the tolerance for different version of server
			// implementation we loop through the object content here, even
			// though in theory, there is only one WKID element in there
			int wkid = -1, latestwkid = -1;
			// A Present flag marks its key as seen even when the value had the wrong type; wkid
			// and latestwkid stay -1 unless an integer was read, and -1 fails the later positive
			// test.
			bool bWKIDPresent = false, bLatestWKIDPresent = false, bWKTPresent = false;

			string jsonString = jsonParser.JSONString();

			if (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT)
			{
				do
				{
					var nIndex = jsonParser.CurrentTokenStartIndex();
					if (!bWKIDPresent && String.Compare(jsonString, nIndex,
						"wkid", 0, 4, true) == 0)
					{
						bWKIDPresent = true;
						// Only an integer token is accepted; a string or fractional value leaves
						// wkid at -1.
						if (jsonParser.NextToken() == JSONParser.JSONToken.VALUE_NUMBER_INT)
						{
							wkid = jsonParser.CurrentInt32Value();
						}
					}
					else if (!bLatestWKIDPresent && String.Compare(jsonString, nIndex,
						"latestwkid", 0, 10, true) == 0)
					{
						bLatestWKIDPresent = true;
						if (jsonParser.NextToken() == JSONParser.JSONToken.VALUE_NUMBER_INT)
						{
							latestwkid = jsonParser.CurrentInt32Value();
						}
					}
					else if (!bWKTPresent && String.Compare(jsonString, nIndex,
						"wkt", 0, 3, true) == 0)
					{
						bWKTPresent = true;
						// Only a string token is accepted as wkt.
						if (jsonParser.NextToken() == JSONParser.JSONToken.VALUE_STRING)
						{
							wkt = jsonParser.CurrentString();
						}
					}
					else
					{
						// Any other key is skipped together with its nested content.
						jsonParser.NextToken();
						jsonParser.SkipChildren();
					}
				}
				while (jsonParser.NextToken() != JSONParser.JSONToken.END_OBJECT);
			}

			// Ending on the closing brace lets a caller's loop NextToken move on to the next key
			// of the enclosing object.
			if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_OBJECT)
			{
				// input ptr should point to the end of spatial reference
				if (GeometryException.m_assertOnException)
					System.Diagnostics.Debug.Assert(false);

				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			// An empty wkt string is treated as absent.
			if (wkt != null && wkt.Length != 0)
			{
				try
				{
					spatialReference = SpatialReference.Create(wkt);
				}
				catch (Exception e) { }
			}

			if (spatialReference == null)
			{
				// latestwkid is tried before wkid, and wkid only if that attempt leaves
				// spatialReference null.
				if (latestwkid > 0)
				{
					try
					{
						spatialReference = SpatialReference.Create(latestwkid);
					}
					catch (Exception e) { }
				}

				if (spatialReference == null && wkid > 0)
				{
					try
					{
						spatialReference = SpatialReference.Create(wkid);
					}
					catch (Exception e) { }
				}
			}
			return spatialReference;
		}
		#endregion
		#region Fields
		/// <summary>
		/// Source of the JSON strings; also supplies the IDs reported by GetGeometryID.
		/// </summary>
		StringCursor m_inputStrings;
		/// <summary>
		/// Passed unchanged to every import call made by Next.
		/// </summary>
		private int m_importFlags;
		/// <summary>
		/// Selects the branch in Next; assigned only in the constructor.
		/// </summary>
		private Geometry.GeometryType m_type;
		/// <summary>
		/// -1 until the first string is read, then the ID of the last string read.
		/// </summary>
		int m_index;
		/// <summary>
		/// One parser reused for every string; Next resets it before each import.
		/// </summary>
		JSONParser m_jsonParser;
		#endregion
	}
}
