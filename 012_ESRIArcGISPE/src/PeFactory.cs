using System;
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Entry points to initialize the database, create objects by code or name and resolve missing
	/// codes.
	/// </summary>
	public class PeFactory
	{
		/**
		 * Initializes the Projection Engine Object Creation Facility.	
		 * @param dbDefs
		 * Definitions needed for database setup.
		 */
		public static void initialize(string dbDefs)
		{
			PeDatabase.init(dbDefs, 0);
		}

		/**
		 * Uninitializes the Projection Engine Database.
		 */
		public static void uninitialize()
		{
			PeDatabase.uninit();
		}

		/**
		 * Returns the PeType code that describes the specified PE object.
		 * @param p
		 * PeObject to examine
		 * @return 
		 * the PeType code
		 */
		public static int getType(PeObject p)
		{
			int t = 0;
			if (p != null) 
			{
				t = p.getType();
				int v;
				switch (t) 
				{
				case PeType.PE_TYPE_UNIT:
					v = getCode(p);
					if (v > 0) 
					{
						// A unit is reported as its specific unit type, taken from the code range
						// mask for its code, when the code is positive.
						t = PeFactoryCodeRanges.getMask(PeType.PE_TYPE_UNIT, v);
					}
					break;
				}
			}

			return t;
		}

		/**
		 * Returns the authority/version details for a PeObject currently defined 
		 * in the database.
		 * This method returns null if the object has not been found in the Factory.
		 * @param p
		 * coordinate system object
		 * @return 
		 * object name/version or null if the object is not in the database
		 */
		public static PeAuthority getAuthority(PeObject p)
		{
			PeAuthority a = null;
			// Authority is only returned for objects that have or can be given a positive code.
			if (p != null && getCode(p) > 0) 
			{
				a = p.getAuth();
			}

			return a;
		}

		/**
		 * The PeCode value of a PeObject. If the object does not have a code, will try to find it
		 * in the database by name or using authority information. 
		 * @param p
		 * coordinate system object
		 * @return 
		 * PeObject code value or 0
		 */
		public static int getCode(PeObject p) 
		{
			int c;
			if (p == null) 
			{
				return 0;
			}
			
			c = p.getCode();

			// A code of 0 is returned as is without a lookup; only negative codes trigger the name
			// and authority searches.
			if (c >= 0) 
			{
				return c;
			}
					
			int type;
			string name;
			type = p.getType();
			name = p.getName();
			PeDatabaseKeyName key = new PeDatabaseKeyName(name);

			/* search by name in db and object and it's the same	- update with the code */
			PeFactoryObj obj = PeFactoryFind.find(0, type, key, 2);
			if (obj != null) 
			{
				string disp, plural, abbr;
				int refcode;
				c = obj.mHdr.getCode();
				PeObject dbo = factoryByType(obj.mHdr.getType(), c);
				if (dbo != null) 
				{
					// The name match alone is not trusted; the object must also compare equal to
					// the database object before its code is adopted.
					if (p.isEqual(dbo)) 
					{
						/* different code from db - update with code */
						p.setCode(c, obj.mHdr.getAuthName(), obj.mHdr.getAuthVersion());						

						switch (type) 
						{
						case PeType.PE_TYPE_LINUNIT:

							/* preserve display, plural and abbr fields */
							disp = ((PeLinunit) dbo).getDisplay();
							plural = ((PeLinunit) dbo).getPlural();
							abbr = ((PeLinunit) dbo).getAbbr();
							refcode = ((PeLinunit) dbo).getRefcode();

							((PeLinunit) p).setRefcode(refcode, disp, plural, abbr);
							break;
						case PeType.PE_TYPE_AREAUNIT:

							/* preserve display, plural and abbr fields */
							disp = ((PeAreaunit) dbo).getDisplay();
							plural = ((PeAreaunit) dbo).getPlural();
							abbr = ((PeAreaunit) dbo).getAbbr();
							refcode = ((PeAreaunit) dbo).getRefcode();

							((PeAreaunit) p).setRefcode(refcode, disp, plural, abbr);
							break;
						}
						// The temporary database object is released on both the match and mismatch
						// paths.
						dbo.Delete();
						return c;
					}
					else 
					{
						dbo.Delete();
					}
				}
			}

			/* search by authority - update with the code */
			PeAuthority a = p.getAuth();
			if (a != null) 
			{
				c = a.getCode();
				// An authority code is accepted only if it falls in a code range for this object
				// type.
				if (PeFactoryCodeRanges.checkCodeByType(type, c)) 
				{
					p.setCode(c, a.getName(), a.getVersion());					
					return c;
				}					
			}

			p.setCode(0, "", "");
			return 0;
		}

		/**
		 * Recursively walks the child objects of passed PeCoordsys, checking the codes 
		 * in each against/database or authority information.
		 * @param p
		 * coordinate system object
		 * @return 
		 * the number of objects, including child objects, without a valid code
		 */
		public static int validateCodes(PeObject p) 
		{
			int m = 0;
			if (p != null) 
			{
				if (getCode(p) == 0) 
				{
					m++;
				}

				switch (p.getType()) 
				{
				case PeType.PE_TYPE_GEOGCS:
					m += validateCodes(((PeGeogcs) p).getDatum());
					m += validateCodes(((PeGeogcs) p).getPrimem());
					m += validateCodes(((PeGeogcs) p).getUnit());
					break;

				case PeType.PE_TYPE_PROJCS:
					m += validateCodes(((PeProjcs) p).getGeogcs());
					m += validateCodes(((PeProjcs) p).getUnit());
					break;

				case PeType.PE_TYPE_VERTCS:
					m += validateCodes(((PeVertcs) p).getHVDatum());
					m += validateCodes(((PeVertcs) p).getUnit());
					break;

				case PeType.PE_TYPE_GEOXYZCS:
					m += validateCodes(((PeGeoxyzcs) p).getGeogcs());
					m += validateCodes(((PeGeoxyzcs) p).getUnit());
					break;

				case PeType.PE_TYPE_HVCOORDSYS:
					m += validateCodes(((PeHVCoordsys) p).getCoordsys());
					m += validateCodes(((PeHVCoordsys) p).getVertcs());
					break;

				case PeType.PE_TYPE_DATUM:
					m += validateCodes(((PeDatum) p).getSpheroid());
					break;

				case PeType.PE_TYPE_GEOGTRAN:
					m += validateCodes(((PeGeogtran) p).getGeogcs1());
					m += validateCodes(((PeGeogtran) p).getGeogcs2());
					break;

				case PeType.PE_TYPE_VERTTRAN:
					m += validateCodes(((PeVerttran) p).getCoordsys());
					m += validateCodes(((PeVerttran) p).getVertcs1());
					m += validateCodes(((PeVerttran) p).getVertcs2());
					break;
				}
			}

			return m;
		}

		/**
		 * Creates a PE object from an object name.
		 * @param type
		 * @param name
		 * @return
		 * the PE object, if found, null otherwise.
		 */
		public static PeObject fromName(int type, string name) 
		{
			PeObject dbobj = null;
			if (name != null) 
			{
				PeDatabaseKeyName key = new PeDatabaseKeyName(name);
				PeFactoryObj obj = PeFactoryFind.find(0, type, key, 2);
				if (obj != null) 
				{
					dbobj = PeFactoryCreateObj.create(obj);
				}
			}

			return dbobj;
		}

		/**
		 * Returns the count of PeObjects defined by the passed PE_TYPE defintion.
		 * @param type
		 * PeType of the object 
		 * @return
		 * count of PeObjects defined by the passed PE_TYPE
		 */
		public static int count(int type) 
		{
			// The database is initialized before counting; repeated calls rely on init tolerating
			// being called again.
			PeDatabase.init(null, 0);
			return PeDatabase.Count(0, null, type, 1);
		}

		public static PeObject factoryByType(int type, int code) 
		{
			int mask;
			if (type == 0) 
			{
				// With type 0 the type is deduced from the code: the mask gives every type whose
				// range holds the code.
				mask = PeFactoryCodeRanges.getMask(119537663, code);
				if (mask == 0) 
				{
					return null;
				}

				int cnt = 0;
				for (int n = 0; n < 32; ++n) 
				{
					int nbit = 1 << n;
					if ((mask & nbit) != 0) 
					{
						cnt++;

						// Stops once a bit equals the whole mask, i.e. the mask has a single bit;
						// any second set bit makes cnt above 1.
						if (nbit == mask) 
						{
							break;
						}
					}
				}

				// A code shared by several types is ambiguous, so no object is created.
				if (cnt > 1) 
				{
					return null;
				}

				// A single-bit mask is itself a PE type value, so it can be used directly in the
				// switch.
				type = mask;
			}
			
			switch (type) 
			{
			case PeType.PE_TYPE_GEOGCS:
				return geogcs(code);
			case PeType.PE_TYPE_PROJCS:
				return projcs(code);
			case PeType.PE_TYPE_VERTCS:
				return vertcs(code);
			case PeType.PE_TYPE_HVCOORDSYS:
				return hvcoordsys(code);
			case PeType.PE_TYPE_DATUM:
				return datum(code);
			case PeType.PE_TYPE_VDATUM:
				return vdatum(code);
			case PeType.PE_TYPE_GEOGTRAN:
				return geogtran(code);
			case PeType.PE_TYPE_VERTTRAN:
				return verttran(code);
			case PeType.PE_TYPE_LINUNIT:
				return linunit(code);
			case PeType.PE_TYPE_ANGUNIT:
				return angunit(code);
			case PeType.PE_TYPE_AREAUNIT:
				return areaunit(code);
			case PeType.PE_TYPE_PRIMEM:
				return primem(code);
			case PeType.PE_TYPE_SPHEROID:
				return spheroid(code);
			case PeType.PE_TYPE_METHOD:
				return method(code);
			case PeType.PE_TYPE_HTMETHOD:
				return htmethod(code);
			case PeType.PE_TYPE_VTMETHOD:
				return vtmethod(code);
			case PeType.PE_TYPE_PROJECTION:
				return projection(code);
			case PeType.PE_TYPE_PARAMETER:
				return parameter(code);
			case PeType.PE_TYPE_COORDSYS:
				return coordsys(code);
			case PeType.PE_TYPE_HVDATUM:
				return hvdatum(code);
			case PeType.PE_TYPE_UNIT:
				return unit(code);
			}

			return null;
		}

		/**
		 * Creates a method object.
		 * @param code
		 * the object code
		 * @return
		 * On success a new method object with all of the information needed to represent
		 * the method in the Projection Engine, NULL on failure.
		 */
		public static PeMethod method(int code) 
		{
			return (PeMethod) PeFactoryCreate.create(PeType.PE_TYPE_METHOD, code);
		}

		/**
		 * Creates a horizontal transformation method object.
		 * @param code
		 * the object code
		 * @return
		 * On success a new method object with all of the information needed to represent
		 * the method in the Projection Engine, NULL on failure.
		 */
		public static PeHTMethod htmethod(int code) 
		{
			return (PeHTMethod) PeFactoryCreate.create(PeType.PE_TYPE_HTMETHOD, code);
		}

		/**
		 * Creates a vertical transformation method object.
		 * @param code
		 * the object code
		 * @return
		 * On success a new method object with all of the information needed to represent
		 * the method in the Projection Engine, NULL on failure.
		 */
		public static PeVTMethod vtmethod(int code) 
		{
			return (PeVTMethod) PeFactoryCreate.create(PeType.PE_TYPE_VTMETHOD, code);
		}

		/**
		 * Creates a projection object.
		 * @param code
		 * the object code
		 * @return
		 * On success a new projection object with all of the information needed to represent
		 * the projection in the Projection Engine, NULL on failure.
		 */
		public static PeProjection projection(int code) 
		{
			return (PeProjection) PeFactoryCreate.create(PeType.PE_TYPE_PROJECTION, code);
		}
		
		/**
		 * Creates a parameter object.
		 * @param code
		 * the object code
		 * @return
		 * On success a new parameter object with all of the information needed to represent
		 * the parameter in the Projection Engine, NULL on failure.
		 */
		public static PeParameter parameter(int code) 
		{
			return (PeParameter) PeFactoryCreate.create(PeType.PE_TYPE_PARAMETER, code);
		}

		/**
		 * Creates a unit object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeUnit unit(int code) 
		{
			return (PeUnit) PeFactoryCreate.create(PeType.PE_TYPE_UNIT, code);
		}

		/**
		 * Creates a coordinate system object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeCoordsys coordsys(int code) 
		{
			return (PeCoordsys) PeFactoryCreate.create(PeType.PE_TYPE_COORDSYS, code);
		}

		/**
		 * Creates a horizontal or vertical datum object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeHVDatum hvdatum(int code) 
		{
			return (PeHVDatum) PeFactoryCreate.create(PeType.PE_TYPE_HVDATUM, code);
		}

		/**
		 * Creates a geographic coordinate system object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeGeogcs geogcs(int code) 
		{
			return (PeGeogcs) PeFactoryCreate.create(PeType.PE_TYPE_GEOGCS, code);
		}

		/**
		 * Creates a projected coordinate system object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeProjcs projcs(int code) 
		{
			return (PeProjcs) PeFactoryCreate.create(PeType.PE_TYPE_PROJCS, code);
		}

		/**
		 * Creates a vertical coordinate system object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeVertcs vertcs(int code) 
		{
			return (PeVertcs) PeFactoryCreate.create(PeType.PE_TYPE_VERTCS, code);
		}

		/**
		 * Creates a geocentric coordinate system object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeGeoxyzcs geoxyzcs(int code) 
		{
			return (PeGeoxyzcs) PeFactoryCreate.create(PeType.PE_TYPE_GEOXYZCS, code);
		}

		/**
		 * Creates a horizontal-vertical coordinate system object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeHVCoordsys hvcoordsys(int code) 
		{
			return (PeHVCoordsys) PeFactoryCreate.create(PeType.PE_TYPE_HVCOORDSYS, code);
		}

		/**
		 * Creates a datum object.
		 * @param code
		 * the object code
		 * @return 
		 * On success a new datum object with all of the information needed to represent 
		 * the datum in the Projection Engine, NULL on failure.
		 */
		public static PeDatum datum(int code) 
		{
			return (PeDatum) PeFactoryCreate.create(PeType.PE_TYPE_DATUM, code);
		}

		/**
		 * Creates a vertical datum object.
		 * @param code
		 * the object code
		 * @return 
		 * On success a new datum object with all of the information needed to represent 
		 * the datum in the Projection Engine, NULL on failure.
		 */
		public static PeVDatum vdatum(int code) 
		{
			return (PeVDatum) PeFactoryCreate.create(PeType.PE_TYPE_VDATUM, code);
		}

		/**
		 * Creates a geographic transformation object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeGeogtran geogtran(int code) 
		{
			return (PeGeogtran) PeFactoryCreate.create(PeType.PE_TYPE_GEOGTRAN, code);
		}

		/**
		 * Creates a vertical transformation object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeVerttran verttran(int code) 
		{
			return (PeVerttran) PeFactoryCreate.create(PeType.PE_TYPE_VERTTRAN, code);
		}

		/**
		 * Creates an angular unit object.
		 * @param code
		 * the object code
		 * @return 
		 * On success a new angunit object with all of the information needed to represent 
		 * the angunit in the Projection Engine, NULL on failure.
		 */
		public static PeAngunit angunit(int code) 
		{
			return (PeAngunit) PeFactoryCreate.create(PeType.PE_TYPE_ANGUNIT, code);
		}

		/**
		 * Creates a linear unit object.
		 * @param code
		 * the object code
		 * @return 
		 * On success a new linear unit object with all of the information needed to represent 
		 * the linear unit in the Projection Engine, NULL on failure.
		 */
		public static PeLinunit linunit(int code) 
		{
			return (PeLinunit) PeFactoryCreate.create(PeType.PE_TYPE_LINUNIT, code);
		}

		/**
		 * Creates an areal unit object.
		 * @param code
		 * the object code
		 * @return 
		 * On success a new areal unit object with all of the information needed to represent 
		 * the areal unit in the Projection Engine, NULL on failure.
		 */
		public static PeAreaunit areaunit(int code) 
		{
			return (PeAreaunit) PeFactoryCreate.create(PeType.PE_TYPE_AREAUNIT, code);
		}

		/**
		 * Creates a prime meridian object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PePrimem primem(int code) 
		{
			return (PePrimem) PeFactoryCreate.create(PeType.PE_TYPE_PRIMEM, code);
		}

		/**
		 * Creates a spheroid object.
		 * @param code
		 * the object code
		 * @return 
		 * the new object, NULL on failure.
		 */
		public static PeSpheroid spheroid(int code) 
		{
			return (PeSpheroid) PeFactoryCreate.create(PeType.PE_TYPE_SPHEROID, code);
		}

		/**
		 * Creates the metadata of a PE object of the requested type.
		 * @param type
		 * the object type
		 * @param code
		 * the object code
		 * @return 
		 * the metadata object, NULL on failure.
		 */
		public static PeMetadata metadata(int type, int code) 
		{
			return PeFactoryCreate.createMetadata(type, code);
		}

		/**
		 * LinunitToAreaunit - Converts an PeLinunit to an PeAreaunit
		 * @param u
		 * PeLinunit unit to derive areaunit
		 * @return
		 * the areaunit that complements the linear unit, or null if the linear unit 
		 * has no valid factory code.	 The linear unit is not altered.
		 */
		public PeAreaunit linunitToAreaunit(PeLinunit u) 
		{
			PeAreaunit a = null;
			int c = getCode(u);
			// Without a valid factory code the reference code is not trusted and null is returned.
			if (c > 0) 
			{
				c = u.getRefcode();
				a = areaunit(c);
			}
			return a;
		}

		/**
		 * AreaunitToLinunit - Converts an PeAreaunit to an PeLinunit
		 * @param a
		 * PeAreaunit unit to derive PeLinunit
		 * @return
		 * the linear unit that complements the areal unit, or null if the areal unit 
		 * has no valid factory code.	 The areal unit is not altered.
		 */
		public PeLinunit areaunitToLinunit(PeAreaunit a) 
		{
			PeLinunit l = null;
			int c = getCode(a);
			if (c > 0) 
			{
				c = a.getRefcode();
				l = linunit(c);
			}
			return l;
		}
	}
}
