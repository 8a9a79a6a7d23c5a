/*
 * Parses JSON into geometries and spatial references. Every parser-based method follows the same
 * steps: step past an initial NONE token, require START_OBJECT, run one
 * OperatorImportFromJSONCursor import chosen by geometry type, then require the parser to be on
 * END_OBJECT. A failed check throws GeometryException with invalid_argument, after a debug assert
 * when m_assertOnException is set. Execute keeps both the geometry and the spatial reference,
 * while ImportGeometry keeps only the geometry. The string overload wraps the text in a new
 * parser, and the cursor overload defers to OperatorImportFromJSONCursor.
 */
namespace aldeVio
{
    class OperatorImportFromJSONLocal : OperatorImportFromJSON
    {
        internal OperatorImportFromJSONLocal(OperatorFactory engine)
            : base(engine)
        {
        }

        public override MapGeometry Execute(int importFlags, Geometry.GeometryType type, JSONParser jsonParser, ProgressTracker progressTracker)
        {
            SpatialReference sr = null; // ref
            Geometry geom = null; // ref
            MapGeometry mapGeom = null;

            // A parser that has not been read yet reports NONE, so one NextToken moves it onto the
            // first token before the START_OBJECT check.
            if (jsonParser.CurrentToken() == JSONParser.JSONToken.NONE)
            {
                jsonParser.NextToken();
            }

            if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_OBJECT)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            // Each import call fills geom and sr through ref parameters; here both trailing flags
            // are true. A type outside these six cases runs no import, so the END_OBJECT check
            // below decides whether the call throws.
            switch (type)
            {
                case Geometry.GeometryType.enumEnvelope:
                    OperatorImportFromJSONCursor.ImportMapEnvelopeFromJSON(importFlags, jsonParser, ref geom, ref sr, true, true);
                    break;

                case Geometry.GeometryType.enumMultiPoint:
                    OperatorImportFromJSONCursor.ImportMapMultiPointFromJSON(importFlags, jsonParser, ref geom, ref sr, true, true);
                    break;

                case Geometry.GeometryType.enumPoint:
                    OperatorImportFromJSONCursor.ImportMapPointFromJSON(importFlags, jsonParser, ref geom, ref sr, true, true);
                    break;

                case Geometry.GeometryType.enumPolygon:
                    OperatorImportFromJSONCursor.ImportMapPolygonFromJSON(importFlags, jsonParser, ref geom, ref sr, true, true);
                    break;

                case Geometry.GeometryType.enumPolyline:
                    OperatorImportFromJSONCursor.ImportMapPolylineFromJSON(importFlags, jsonParser, ref geom, ref sr, true, true);
                    break;

                // With enumUnknown, the generic importer is used and the geometry's kind is taken
                // from the JSON itself.
                case Geometry.GeometryType.enumUnknown: // Unknown - just import
                    OperatorImportFromJSONCursor.ImportMapGeometryFromJSON(importFlags, jsonParser, ref geom, ref sr, true, true);
                    break;
            }

            // The import must leave the parser on the object's closing brace; otherwise the input
            // counts as malformed.
            if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_OBJECT)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            // A null result means neither a geometry nor a spatial reference was found. If either
            // one is present, both are wrapped, and the missing one stays null.
            if ((geom != null) || (sr != null))
                mapGeom = new MapGeometry(geom, sr);
            return mapGeom;
        }

        public override MapGeometry Execute(int importFlags, Geometry.GeometryType type, string @string, ProgressTracker progressTracker)
        {
            // A fresh parser is created for each call, so no parsing state is shared between calls
            // to this overload.
            JSONParser jsonParser = new JSONParser();
            jsonParser.ResetParser(@string);

            return Execute(importFlags, type, jsonParser, progressTracker);
        }

        /// <summary>
        /// Multiple strings are imported by returning an OperatorImportFromJSONCursor built from
        /// the same arguments.
        /// </summary>
        public override GeometryCursor Execute(int importFlags, Geometry.GeometryType type, StringCursor strings, ProgressTracker progressTracker)
        {
            return new OperatorImportFromJSONCursor(importFlags, type, strings, progressTracker);
        }

        /// <summary>
        /// Mirrors the MapGeometry Execute but passes false as the final import flag and returns
        /// only the geometry. The spatial reference filled in by the import is dropped.
        /// </summary>
        public override Geometry ImportGeometry(int importFlags, Geometry.GeometryType type, JSONParser jsonParser, ProgressTracker progressTracker)
        {
            Geometry geom = null;
            // Each case gets its own pair of ref targets, and only the geometry is copied into
            // geom afterwards.
            Geometry geomEnv = null; SpatialReference srEnv = null; // dummy refs.
            Geometry geomMP = null, geomUnknown = null, geomPoly = null; SpatialReference srMP = null, srUnknown = null, srPoly = null; // dummy refs.
            Geometry geomPoint = null, geomPolyline = null; SpatialReference srPoint = null, srPolyline = null; // dummy refs.

            if (jsonParser.CurrentToken() == JSONParser.JSONToken.NONE)
            {
                jsonParser.NextToken();
            }

            if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_OBJECT)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            switch (type)
            {
                case Geometry.GeometryType.enumEnvelope:
                    OperatorImportFromJSONCursor.ImportMapEnvelopeFromJSON(importFlags, jsonParser, ref geomEnv, ref srEnv, true, false);
                    geom = geomEnv;
                    break;

                case Geometry.GeometryType.enumMultiPoint:
                    OperatorImportFromJSONCursor.ImportMapMultiPointFromJSON(importFlags, jsonParser, ref geomMP, ref srMP, true, false);
                    geom = geomMP;
                    break;

                case Geometry.GeometryType.enumPoint:
                    OperatorImportFromJSONCursor.ImportMapPointFromJSON(importFlags, jsonParser, ref geomPoint, ref srPoint, true, false);
                    geom = geomPoint;
                    break;

                case Geometry.GeometryType.enumPolygon:
                    OperatorImportFromJSONCursor.ImportMapPolygonFromJSON(importFlags, jsonParser, ref geomPoly, ref srPoly, true, false);
                    geom = geomPoly;
                    break;

                case Geometry.GeometryType.enumPolyline:
                    OperatorImportFromJSONCursor.ImportMapPolylineFromJSON(importFlags, jsonParser, ref geomPolyline, ref srPolyline, true, false);
                    geom = geomPolyline;
                    break;

                case Geometry.GeometryType.enumUnknown: // Unknown - just import
                    OperatorImportFromJSONCursor.ImportMapGeometryFromJSON(importFlags, jsonParser, ref geomUnknown, ref srUnknown, true, false);
                    geom = geomUnknown;
                    break;
            }

            // The same closing check as Execute applies, so a geometry is returned only when its
            // whole JSON object was consumed.
            if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_OBJECT)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return geom;
        }

        /// <summary>
        /// Reads a JSON object holding only a spatial reference, with the same NONE skip and brace
        /// checks as the geometry imports.
        /// </summary>
        public override SpatialReference ImportSpatialReference(JSONParser jsonParser, ProgressTracker progressTracker)
        {
            if (jsonParser.CurrentToken() == JSONParser.JSONToken.NONE)
            {
                jsonParser.NextToken();
            }

            if (jsonParser.CurrentToken() != JSONParser.JSONToken.START_OBJECT)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            // The spatial reference is read from inside the object, and the parser must be left on
            // END_OBJECT for the check that follows.
            SpatialReference spatialRef = OperatorImportFromJSONCursor.ImportFromJSONSpatialReference(jsonParser);

            if (jsonParser.CurrentToken() != JSONParser.JSONToken.END_OBJECT)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return spatialRef;
        }
    }
}
