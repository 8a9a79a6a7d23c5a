/*
 * Converts coordinates between two spatial references through the PE library: projected input is
 * first unprojected to geographic, then moved between datums by a geographic transformation, then
 * projected again if the target system is projected. The constructors clone the coordinate systems
 * they use. They take a GeoTransformation from the caller or pick a default one, and record
 * whether that transformation runs forward relative to SpatialReference1. The public Coordinate
 * and collection methods check their input, pack X/Y pairs into an n-by-2 array, let the private
 * array routines change it in place, and rebuild coordinates from the rows. Dispose deletes the
 * coordinate systems and the GeoTransformation, and also the WGS84 reference when this converter
 * created it.
 */
namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
    using System;
    using System.Collections.Generic;
    using ESRI.ArcGIS.PE;
    using ESRI.ArcGIS.Mobile.Geometries;

    /// <summary>
    /// Describes a conversion between two spatial references.
    /// </summary>
    public class SpatialReferenceConverter : IDisposable
    {
        /// <summary>
        /// The getType() value this class treats as projected; only systems reporting it go through
        /// projToGeog or geogToProj, and any other type is used as geographic without that step.
        /// </summary>
        const int ProjectedCoordsysType = 2;

        /// <summary>
        /// Coordinate systems owned by this instance, cloned or newly created, so Dispose can
        /// delete them without touching the PeCoordsys objects held by the SpatialReference
        /// arguments.
        /// </summary>
        PeCoordsys _coordsys1;
        PeCoordsys _coordsys2;
        /// <summary>
        /// True when the GeoTransformation's own direction runs from SpatialReference1's datum to
        /// SpatialReference2's; ForwardDirection and ReverseDirection read it to pick
        /// PE_TRANSFORM_1_TO_2 or PE_TRANSFORM_2_TO_1.
        /// </summary>
        bool _geoTransformationIsForward;
        /// <summary>
        /// Set only by the WGS84 constructors, which create SpatialReference1 themselves;
        /// references passed in by callers are never disposed here.
        /// </summary>
        bool _disposeSpatialReference1;

        /// <summary>
        /// Creates an instance of <see cref="SpatialReferenceConverter"/>.
        /// </summary>
        /// <param name="spatialReference1"></param>
        /// <param name="spatialReference2"></param>
        public SpatialReferenceConverter(SpatialReference spatialReference1, SpatialReference spatialReference2)
        {
            // There are no null checks, so a null argument fails here with a
            // NullReferenceException. Both properties are set before
            // CreateDefaultGeoTransformation because it reads them.
            _coordsys1 = ((PeObject)spatialReference1.PeCoordsys).clone() as PeCoordsys;
            _coordsys2 = ((PeObject)spatialReference2.PeCoordsys).clone() as PeCoordsys;
            this.SpatialReference1 = spatialReference1;
            this.SpatialReference2 = spatialReference2;

            // Throws InvalidOperationException when the two datums have no transformation between
            // them.
            CreateDefaultGeoTransformation();
        }

        /// <summary>
        /// Creates an instance of <see cref="SpatialReferenceConverter"/>.
        /// </summary>
        /// <param name="spatialReference1"></param>
        /// <param name="spatialReference2"></param>
        /// <param name="geoTransformation"></param>
        public SpatialReferenceConverter(SpatialReference spatialReference1, SpatialReference spatialReference2, GeoTransformation geoTransformation)
        {
            _coordsys1 = ((PeObject)spatialReference1.PeCoordsys).clone() as PeCoordsys;
            _coordsys2 = ((PeObject)spatialReference2.PeCoordsys).clone() as PeCoordsys;
            // Takes the caller's transformation as given; the next line asks it which way it runs
            // compared with spatialReference1, so a null geoTransformation fails there.
            this.GeoTransformation = geoTransformation;
            _geoTransformationIsForward = this.GeoTransformation.IsForward(spatialReference1);
            this.SpatialReference1 = spatialReference1;
            this.SpatialReference2 = spatialReference2;
        }

        // for optimized WGS84 converter
        internal SpatialReferenceConverter(SpatialReference spatialReference2, GeoTransformation geoTransfromation)
        {
            // The first system is always WGS84, built from its code instead of cloned from a
            // reference.
            _coordsys1 = PeFactory.coordsys(SpatialReference.Wgs84Code);
            _coordsys2 = (((PeObject)spatialReference2.PeCoordsys).clone() as PeCoordsys);
            _disposeSpatialReference1 = true;
            // This WGS84 reference belongs to the converter, which is why the flag above is set.
            this.SpatialReference1 = SpatialReference.CreateWgs84SpatialReference();
            this.SpatialReference2 = spatialReference2;
            this.GeoTransformation = geoTransfromation;
            _geoTransformationIsForward = this.GeoTransformation.IsForward(this.SpatialReference1);
        }

        // for optimized WGS84 converter
        internal SpatialReferenceConverter(SpatialReference spatialReference2)
        {
            _coordsys1 = PeFactory.coordsys(SpatialReference.Wgs84Code);
            _coordsys2 = (((PeObject)spatialReference2.PeCoordsys).clone() as PeCoordsys);
            _disposeSpatialReference1 = true;
            this.SpatialReference1 = SpatialReference.CreateWgs84SpatialReference();
            this.SpatialReference2 = spatialReference2;
            CreateDefaultGeoTransformation();
        }

        /// <summary>
        /// Reuses the other converter's references and its GeoTransformation object rather than
        /// copies. The clones and the direction flag are rebuilt, and _disposeSpatialReference1
        /// stays false, so this copy never disposes SpatialReference1.
        /// </summary>
        internal SpatialReferenceConverter(SpatialReferenceConverter other)
            : this(other.SpatialReference1, other.SpatialReference2, other.GeoTransformation)
        {
        }

        /// <summary>
        /// Gets a collection of GeoTransformations that can be used to convert between spatial references defined by specified arguments.
        /// </summary>
        /// <param name="spatialReference1"></param>
        /// <param name="spatialReference2"></param>
        /// <returns></returns>
        public static IList<GeoTransformation> GetGeoTransformations(SpatialReference spatialReference1, SpatialReference spatialReference2)
        {
            // Both checks run before any PE call, so a null argument fails with
            // ArgumentNullException instead of an error deeper in the library.
            if (spatialReference1 == null)
            {
                throw new ArgumentNullException("spatialReference1");
            }
            if (spatialReference2 == null)
            {
                throw new ArgumentNullException("spatialReference2");
            }

            // Only the geographic coordinate systems matter for datum transformations, so two
            // projected references on the same datum get the identity case below.
            return GetGeoTransformations(spatialReference1.PeGeographicCoordinateSystem, spatialReference2.PeGeographicCoordinateSystem);
        }

        private static IList<GeoTransformation> GetGeoTransformations(PeGeogcs geogcs1, PeGeogcs geogcs2)
        {
            List<GeoTransformation> geoTransformations = new List<GeoTransformation>();
            // When the datums are equal, no list lookup is made; a single GeoTransformation built
            // from geogcs1 is returned.
            if (geogcs1.isEqual(geogcs2))
            {
                geoTransformations.Add(new GeoTransformation(geogcs1));
                return geoTransformations;
            }

            // getGTlist fills count as an out value, and the loop is bounded by count.val rather
            // than by the array's length. When count is zero the list comes back empty.
            PeInteger count = new PeInteger();
            PeGTlistEntry[] peGTlistEntry = PeGTlist.getGTlist(geogcs1, geogcs2, 1, count);
            for (int i = 0; i < count.val; i++)
			{
                // Each list entry contributes only its getGeogtran1() transformation.
                geoTransformations.Add(new GeoTransformation(peGTlistEntry[i].getGeogtran1())); 
			}
            return geoTransformations;
        }

        /// <summary>
        /// Gets the first spatial reference.
        /// </summary>
        public SpatialReference SpatialReference1
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the second spatial reference.
        /// </summary>
        public SpatialReference SpatialReference2
        {
            get;
            private set;
        }

        /// <summary>
        /// Picks a default transformation: an identity one when the references are equivalent,
        /// otherwise the first entry from the list. The direction flag is set in both cases.
        /// </summary>
        private void CreateDefaultGeoTransformation()
        {
            if (this.SpatialReference1.EquivalentTo(this.SpatialReference2))
            {
                this.GeoTransformation = new GeoTransformation(this.SpatialReference1);
                _geoTransformationIsForward = true;
                return;
            }

            IList<GeoTransformation> geoTransformations = GetGeoTransformations(this.SpatialReference1.PeGeographicCoordinateSystem, this.SpatialReference2.PeGeographicCoordinateSystem);
            if (geoTransformations.Count > 0)
            {
                this.GeoTransformation = geoTransformations[0] ;
                // Uses the PeCoordsys overload of IsForward, while the other constructors pass a
                // SpatialReference.
                _geoTransformationIsForward = this.GeoTransformation.IsForward(this.SpatialReference1.PeCoordsys);
                return;
			}

            throw new InvalidOperationException("No defined geo-transformation found.");
        }

        #region IDisposable Members

        /// <summary>
        /// Releases all resources used by this <see cref="SpatialReferenceConverter"/> instance.
        /// </summary>
        ~SpatialReferenceConverter()
        {
            // Passes false, so the finalizer releases nothing; all PE cleanup happens only through
            // an explicit Dispose.
            this.Dispose(false);
        }

        /// <summary>
        /// Releases all resources used by this <see cref="SpatialReferenceConverter"/> instance.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            // After an explicit Dispose the finalizer is not needed.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases all resources used by this <see cref="SpatialReferenceConverter"/> instance.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // Each field is nulled after release, so calling Dispose twice skips everything
            // already released.
            if (disposing)
            {
                if (_disposeSpatialReference1 && (this.SpatialReference1 != null))
                {
                    this.SpatialReference1.Dispose();
                    this.SpatialReference1 = null;
                }
                if (this.GeoTransformation != null)
                {
                    this.GeoTransformation.Dispose();
                }
                this.GeoTransformation = null;

                if (_coordsys1 != null)
                {
                    _coordsys1.Delete();
                    _coordsys1 = null;
                }
                
                if (_coordsys2 != null)
                {
                    _coordsys2.Delete();
                    _coordsys2 = null;
                }
            }
        }
        #endregion

        /// <summary>
        /// Gets a value that indicates whether the conversion between spatial references defined by the current instances SpatialReference1 and SpatialReference2 properties is defined.
        /// </summary>
        public bool IsValid
        {
            get
            {
                // Only checks for a GeoTransformation, so it is false after Dispose or after the
                // setter is given null; the conversion methods throw in that case.
                return (this.GeoTransformation != null);
            }
        }

        /// <summary>
        /// Gets or sets the geo-transformation to be used to convert between spatial references defined by the current instances SpatialReference1 and SpatialReference2 properties.
        /// </summary>
        public GeoTransformation GeoTransformation
        {
            get;
            set;
        }

        /// <summary>
        /// Converts every row of xyArray in place, in three steps: unproject in the source system,
        /// change datum, then project into the target system. Length &gt;&gt; 1 is the point count,
        /// because an n-by-2 array has 2n elements; for example, 3 points give a Length of 6 and a
        /// count of 3.
        /// </summary>
        internal void FromSpatialReference1ToSpatialReference2(double[,] xyArray)
        {
            if (GeoTransformation == null)
                throw new InvalidOperationException();
            
            if (_coordsys1.getType() == ProjectedCoordsysType)
            {
                PeCSTransformations.projToGeog(_coordsys1 as PeProjcs, xyArray.Length >> 1, xyArray);
            }
            
            // ForwardDirection turns the stored direction around when needed, so points always
            // move from SpatialReference1's datum to SpatialReference2's.
            PeGTTransformations.geogToGeog(GeoTransformation.m_geoTransformation, xyArray.Length >> 1, xyArray, null,
                                           (int) ForwardDirection);
            
            if (_coordsys2.getType() == ProjectedCoordsysType)
            {
                PeCSTransformations.geogToProj(_coordsys2 as PeProjcs, xyArray.Length >> 1, xyArray);
            }
       }

        /// <summary>
        /// Converts the specified Coordinate from SpatialReference1 to SpatialReference2.
        /// </summary>
        /// <param name="coordinate"></param>
        /// <returns></returns>
        public Coordinate FromSpatialReference1ToSpatialReference2(Coordinate coordinate)
        {
            if (!IsValid)
            {
                throw new InvalidOperationException();
            }

            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }

            // An empty coordinate is answered with a new Coordinate() and never reaches PE.
            if (coordinate.IsEmpty)
            {
                return new Coordinate();
            }
            // A one-row array lets a single point use the same in-place routine as a collection.
            double[,] xyArray = new double[,]{{coordinate.X, coordinate.Y}}; 
            FromSpatialReference1ToSpatialReference2( xyArray);
            return new Coordinate(xyArray[0,0], xyArray[0,1]);
        }

        /// <summary>
        /// Converts the specified Coordinate collection from SpatialReference1 to SpatialReference2.
        /// </summary>
        /// <param name="coordinates"></param>
        /// <returns></returns>
        public CoordinateCollection FromSpatialReference1ToSpatialReference2(IList<Coordinate> coordinates)
        {
            if (!IsValid)
            {
                throw new InvalidOperationException();
            }

            if (coordinates == null)
            {
                throw new ArgumentNullException("coordinates");
            }

            // Returns early so that no zero-row array is passed to PE.
            if (coordinates.Count == 0)
            {
                return new CoordinateCollection();
            }

            // Row i holds coordinates[i], so the output keeps the input order.
            double[,] xyArray = new double[coordinates.Count,2];
            for (int i = 0; i < coordinates.Count; i++)
            {
                xyArray[i,0] = coordinates[i].X;
                xyArray[i,1] = coordinates[i].Y;
            }

            FromSpatialReference1ToSpatialReference2(xyArray);
            CoordinateCollection result = new CoordinateCollection();
            for (int i = 0; i < coordinates.Count; i++)
            {
                result.Add(new Coordinate(xyArray[i, 0], xyArray[i, 1]));
            }

            return result;
        }

        /// <summary>
        /// Mirrors the forward routine with the steps reversed: unproject with _coordsys2, apply
        /// ReverseDirection, then project with _coordsys1.
        /// </summary>
        void FromSpatialReference2ToSpatialReference1(double[,] xyArray)
        {
            if (GeoTransformation == null)
                throw new InvalidOperationException();
            if (_coordsys2.getType() == ProjectedCoordsysType)
            {
                PeCSTransformations.projToGeog(_coordsys2 as PeProjcs, xyArray.Length >> 1, xyArray);
            }
            PeGTTransformations.geogToGeog(GeoTransformation.m_geoTransformation, xyArray.Length >> 1, xyArray, null,
                                           (int) ReverseDirection);
            if (_coordsys1.getType() == ProjectedCoordsysType)
            {
                PeCSTransformations.geogToProj(_coordsys1 as PeProjcs, xyArray.Length >> 1, xyArray);
            }

       }

        /// <summary>
        /// Example: when the chosen transformation is defined from SpatialReference2's datum to
        /// SpatialReference1's, the flag is false and this returns PE_TRANSFORM_2_TO_1, which still
        /// moves points from SpatialReference1 to SpatialReference2.
        /// </summary>
        TransformationDirection ForwardDirection
        {
            get
            {
                return _geoTransformationIsForward ? TransformationDirection.PE_TRANSFORM_1_TO_2 : TransformationDirection.PE_TRANSFORM_2_TO_1;
            }
        }

        /// <summary>
        /// Always the opposite of ForwardDirection, so points move from SpatialReference2 back to
        /// SpatialReference1.
        /// </summary>
        TransformationDirection ReverseDirection
        {
            get
            {
                return _geoTransformationIsForward ? TransformationDirection.PE_TRANSFORM_2_TO_1 : TransformationDirection.PE_TRANSFORM_1_TO_2;
            }
        }

        /// <summary>
        /// Converts the specified Coordinate from SpatialReference2 to SpatialReference1.
        /// </summary>
        /// <param name="coordinate"></param>
        /// <returns></returns>
        public Coordinate FromSpatialReference2ToSpatialReference1(Coordinate coordinate)
        {
            if (!IsValid)
            {
                throw new InvalidOperationException();
            }

            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }

            // As in the forward method, an empty coordinate returns a new Coordinate() without
            // calling PE.
            if (coordinate.IsEmpty)
            {
                return new Coordinate();
            }

            double[,] xyArray = new double[,] { { coordinate.X, coordinate.Y } };
            FromSpatialReference2ToSpatialReference1(xyArray);
            return new Coordinate(xyArray[0, 0], xyArray[0, 1]);
        }

        /// <summary>
        /// Converts the specified Coordinate collection from SpatialReference2 to SpatialReference1.
        /// </summary>
        /// <param name="coordinates"></param>
        /// <returns></returns>
        public CoordinateCollection FromSpatialReference2ToSpatialReference1(IList<Coordinate> coordinates)
        {
            if (!IsValid)
            {
                throw new InvalidOperationException();
            }

            if (coordinates == null)
            {
                throw new ArgumentNullException("coordinates");
            }

            // An empty list gives an empty collection before any array is allocated.
            if (coordinates.Count == 0)
            {
                return new CoordinateCollection();
            }

            double[,] xyArray = new double[coordinates.Count, 2];
            for (int i = 0; i < coordinates.Count; i++)
            {
                xyArray[i, 0] = coordinates[i].X;
                xyArray[i, 1] = coordinates[i].Y;
            }

            // Changes xyArray in place; the loop below reads the converted rows back in the input
            // order.
            FromSpatialReference2ToSpatialReference1(xyArray);
            CoordinateCollection result = new CoordinateCollection();
            for (int i = 0; i < coordinates.Count; i++)
            {
                result.Add(new Coordinate(xyArray[i, 0], xyArray[i, 1]));
            }

            return result;
        }
    }
}
