using System;
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
    /// <summary>
    /// A datum transformation between two geographic coordinate systems, used by a
    /// <see cref="SpatialReferenceConverter"/> to move coordinates from one datum to the other.
    /// </summary>
    /// <remarks>
    /// A transformation built from a single spatial reference changes no datum (the "null"
    /// method); one built from a spatial reference and parameters goes from that spatial
    /// reference's datum to WGS84, as a mobile cache defines it. The transformation holds its own
    /// copies of the coordinate systems it joins, so disposing it frees nothing its callers hold.
    /// </remarks>
    public class GeoTransformation : IDisposable
    {
        internal PeGeogtran m_geoTransformation;

        /// <summary>
        /// A transformation that changes no datum, from the spatial reference's geographic
        /// coordinate system to WGS84.
        /// </summary>
        public GeoTransformation(SpatialReference spatialReference)
        {
            if (spatialReference == null)
            {
                throw new ArgumentNullException("spatialReference");
            }
            PeGeogcs geogcs = spatialReference.PeGeographicCoordinateSystem;
            m_geoTransformation = PeGeogtran.fromArgs(geogcs.getName() + "_To_WGS_1984", (PeGeogcs)geogcs.clone(), Wgs84Geogcs(),
                PeFactory.method(PeMethodDefs.PE_MTH_NULL), new PeParameter[PeDefs.PE_PARM_MAX]);
            Name = m_geoTransformation.getName();
            GeoTransformationType = GeoTransformationType.Direct;
            IsReversible = true;
        }

        /// <summary>
        /// A transformation that changes no datum, within one geographic coordinate system.
        /// </summary>
        internal GeoTransformation(PeGeogcs geogcs)
        {
            m_geoTransformation = PeGeogtran.fromArgs(geogcs.getName(), (PeGeogcs)geogcs.clone(), (PeGeogcs)geogcs.clone(),
                PeFactory.method(PeMethodDefs.PE_MTH_NULL), new PeParameter[PeDefs.PE_PARM_MAX]);
            Name = m_geoTransformation.getName();
            GeoTransformationType = GeoTransformationType.Direct;
            IsReversible = true;
        }

        /// <summary>
        /// Wraps a transformation the projection engine listed.
        /// </summary>
        internal GeoTransformation(PeGeogtran geogtran)
        {
            if (geogtran == null)
            {
                throw new ArgumentNullException("geogtran");
            }
            m_geoTransformation = (PeGeogtran)geogtran.clone();
            Name = geogtran.getName();
            GeoTransformationType = ToGeoTransformationType(geogtran.getMethod().getCode());
            IsReversible = true;
        }

        /// <summary>
        /// The transformation from the spatial reference's datum to WGS84 by the method and its
        /// parameters: 3 translations (meters); then 3 rotations (arc-seconds) and the scale
        /// difference (ppm) for the 7-parameter methods; then the rotation origin (meters) for
        /// Molodensky-Badekas; or the single rotation (degrees) for a longitude rotation.
        /// </summary>
        public GeoTransformation(SpatialReference spatialReference, string name, GeoTransformationType type, bool isReversible, double[] parameters)
        {
            if (spatialReference == null)
            {
                throw new ArgumentNullException("spatialReference");
            }
            if (parameters == null)
            {
                throw new ArgumentNullException("parameters");
            }
            int[] codes = ParameterCodes(type);
            if (parameters.Length < codes.Length)
            {
                throw new ArgumentException(Properties.Resources.InvalidOperationException_NoDefinedGeoTransformation, "parameters");
            }
            // The engine keeps a transformation's parameters in fixed slots (translations 0 to 2,
            // rotations 3 to 5, scale 6, rotation origin 7 to 9, longitude offset 10).
            PeParameter[] peParameters = new PeParameter[PeDefs.PE_PARM_MAX];
            for (int i = 0; i < codes.Length; i++)
            {
                int slot = type == GeoTransformationType.LongitudeRotation ? PeDefs.PE_PARM_DLON : i;
                peParameters[slot] = PeFactory.parameter(codes[i]);
                peParameters[slot].setValue(parameters[i]);
            }
            m_geoTransformation = PeGeogtran.fromArgs(string.IsNullOrEmpty(name) ? type.ToString() : name,
                (PeGeogcs)spatialReference.PeGeographicCoordinateSystem.clone(), Wgs84Geogcs(), PeFactory.method(MethodCode(type)), peParameters);
            Name = m_geoTransformation.getName();
            GeoTransformationType = type;
            IsReversible = isReversible;
        }

        ~GeoTransformation()
        {
            Dispose(false);
        }

        public string Name { get; private set; }

        public GeoTransformationType GeoTransformationType { get; private set; }

        public bool IsReversible { get; private set; }

        /// <summary>
        /// True when the transformation starts at the spatial reference's geographic coordinate
        /// system, so that going from it means going forward.
        /// </summary>
        public bool IsForward(SpatialReference spatialReference)
        {
            if (spatialReference == null)
            {
                throw new ArgumentNullException("spatialReference");
            }
            return IsForward(spatialReference.PeCoordsys);
        }

        internal bool IsForward(PeCoordsys coordsys)
        {
            if (m_geoTransformation == null)
            {
                throw new ObjectDisposedException("GeoTransformation");
            }
            PeGeogcs geogcs = coordsys as PeGeogcs;
            if (geogcs == null && coordsys is PeProjcs)
            {
                geogcs = ((PeProjcs)coordsys).getGeogcs();
            }
            return geogcs != null && m_geoTransformation.getGeogcs1().isEqual(geogcs);
        }

        /// <summary>
        /// True when this transformation joins the same two geographic coordinate systems as the
        /// other one (in either direction), so it can take the other's place.
        /// </summary>
        internal bool Validate(GeoTransformation other)
        {
            if (other == null || other.m_geoTransformation == null || m_geoTransformation == null)
            {
                return false;
            }
            PeGeogcs a1 = m_geoTransformation.getGeogcs1();
            PeGeogcs a2 = m_geoTransformation.getGeogcs2();
            PeGeogcs b1 = other.m_geoTransformation.getGeogcs1();
            PeGeogcs b2 = other.m_geoTransformation.getGeogcs2();
            return (a1.isEqual(b1) && a2.isEqual(b2)) || (a1.isEqual(b2) && a2.isEqual(b1));
        }

        private static PeGeogcs Wgs84Geogcs()
        {
            return (PeGeogcs)PeFactory.coordsys(SpatialReference.Wgs84Code).clone();
        }

        private static int MethodCode(GeoTransformationType type)
        {
            switch (type)
            {
                case GeoTransformationType.Direct:
                    return PeMethodDefs.PE_MTH_NULL;
                case GeoTransformationType.MolodenskyBadekas:
                    return PeMethodDefs.PE_MTH_MOLODENSKY_BADEKAS;
                case GeoTransformationType.MolodenskyAbridged:
                    return PeMethodDefs.PE_MTH_MOLODENSKY_ABRIDGED;
                case GeoTransformationType.Molodensky:
                    return PeMethodDefs.PE_MTH_MOLODENSKY;
                case GeoTransformationType.GeocentricTranslation:
                    return PeMethodDefs.PE_MTH_GEOCENTRIC_TRANSLATION;
                case GeoTransformationType.CoordinateFrame:
                    return PeMethodDefs.PE_MTH_COORDINATE_FRAME;
                case GeoTransformationType.PositionVector:
                    return PeMethodDefs.PE_MTH_POSITION_VECTOR;
                case GeoTransformationType.LongitudeRotation:
                    return PeMethodDefs.PE_MTH_LONGITUDE_ROTATION;
                case GeoTransformationType.BursaWolf:
                    return PeMethodDefs.PE_MTH_BURSA_WOLF;
                default:
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_NoDefinedGeoTransformation);
            }
        }

        private static GeoTransformationType ToGeoTransformationType(int methodCode)
        {
            foreach (GeoTransformationType type in Enum.GetValues(typeof(GeoTransformationType)))
            {
                if (type != GeoTransformationType.NotSupported && MethodCode(type) == methodCode)
                {
                    return type;
                }
            }
            return GeoTransformationType.NotSupported;
        }

        private static int[] ParameterCodes(GeoTransformationType type)
        {
            int[] translations = { PeParameterDefs.PE_PAR_X_AXIS_TRANSLATION, PeParameterDefs.PE_PAR_Y_AXIS_TRANSLATION, PeParameterDefs.PE_PAR_Z_AXIS_TRANSLATION };
            int[] sevenParameters = { PeParameterDefs.PE_PAR_X_AXIS_TRANSLATION, PeParameterDefs.PE_PAR_Y_AXIS_TRANSLATION, PeParameterDefs.PE_PAR_Z_AXIS_TRANSLATION,
                PeParameterDefs.PE_PAR_X_AXIS_ROTATION, PeParameterDefs.PE_PAR_Y_AXIS_ROTATION, PeParameterDefs.PE_PAR_Z_AXIS_ROTATION, PeParameterDefs.PE_PAR_SCALE_DIFFERENCE };
            switch (type)
            {
                case GeoTransformationType.Direct:
                    return new int[0];
                case GeoTransformationType.Molodensky:
                case GeoTransformationType.MolodenskyAbridged:
                case GeoTransformationType.GeocentricTranslation:
                    return translations;
                case GeoTransformationType.CoordinateFrame:
                case GeoTransformationType.PositionVector:
                case GeoTransformationType.BursaWolf:
                    return sevenParameters;
                case GeoTransformationType.MolodenskyBadekas:
                    return new int[] { sevenParameters[0], sevenParameters[1], sevenParameters[2], sevenParameters[3], sevenParameters[4], sevenParameters[5], sevenParameters[6],
                        PeParameterDefs.PE_PAR_X_COORD_OF_ROTATION_ORIGIN, PeParameterDefs.PE_PAR_Y_COORD_OF_ROTATION_ORIGIN, PeParameterDefs.PE_PAR_Z_COORD_OF_ROTATION_ORIGIN };
                case GeoTransformationType.LongitudeRotation:
                    return new int[] { PeParameterDefs.PE_PAR_LONGITUDE_OFFSET };
                default:
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_NoDefinedGeoTransformation);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing && m_geoTransformation != null)
            {
                m_geoTransformation.Delete();
            }
            m_geoTransformation = null;
        }
    }
}
