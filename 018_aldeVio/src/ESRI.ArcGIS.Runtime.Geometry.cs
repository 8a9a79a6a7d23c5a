/*
 * Defines the abstract spatial reference type that callers obtain only through static factories,
 * each of which hands its argument to SpatialReferenceImpl and returns that result. The abstract
 * members expose tolerance, coordinate system type, IDs, text, unit and geographic system, and
 * convert Point2D arrays to and from grid and degree notation strings. The remaining two members
 * describe panning.
 */
namespace aldeVio
{
	public abstract partial class SpatialReference
	{
		public enum CSType
		{
			/// <summary>
			/// The numeric values are fixed, so code that stores or compares them as integers stays
			/// valid only if they are not renumbered.
			/// </summary>
			Projected = 2,
			Geographic = 1,
			Local = 0,
			Invalid = -1,
			/// <summary>
			/// Unknown aliases Invalid, so both equal -1 and compare equal; a switch cannot list
			/// both as separate cases.
			/// </summary>
			Unknown = Invalid
		}

		public SpatialReference()
		{
		}

		/// <summary>
		/// The string is passed unchanged to SpatialReferenceImpl.CreateImpl; parsing and any error
		/// handling happen there.
		/// </summary>
		public static SpatialReference Create(string wktext)
		{
			return SpatialReferenceImpl.CreateImpl(wktext);
		}

		public static SpatialReference Create(int wkid)
		{
			return SpatialReferenceImpl.CreateImpl(wkid);
		}

		public static SpatialReference CreateLocal()
		{
			// Passes a null unit to the same factory the unit overload uses, so null is the
			// no-unit case.
			return SpatialReferenceImpl.CreateLocalImpl(null);
		}

		public static SpatialReference CreateLocal(Unit unit)
		{
			return SpatialReferenceImpl.CreateLocalImpl(unit);
		}

		public abstract double GetTolerance(VertexDescription.Semantics semantics);

		public abstract SpatialReference.CSType GetCoordinateSystemType();

		public abstract int GetID();

		public abstract int GetLatestID();

		public abstract int GetOldID();

		public abstract string GetText();

		public abstract Unit GetUnit();

		public abstract SpatialReference GetGCS();

		/// <summary>
		/// MarshalAs U1 marks each bool as a one-byte value when it is marshalled to native code.
		/// </summary>
		public abstract string[] ToMilitaryGrid(MgrsConversionMode mode, int numOfDigits, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool rounding, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool addSpaces, Point2D[] coordinates);

		public abstract Point2D[] FromMilitaryGrid(string[] sStrings, MgrsConversionMode mode);

		public abstract string[] ToUnitedStatesNationalGrid(int numOfDigits, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool rounding, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool addSpaces, Point2D[] coordinates);

		public abstract Point2D[] FromUnitedStatesNationalGrid(string[] strings);

		public abstract string[] ToUniversalTransverseMercator(UtmConversionModeFlags modeFlags, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool addSpaces, Point2D[] coordinates);

		public abstract Point2D[] FromUniversalTransverseMercator(UtmConversionModeFlags modeFlags, string[] strings);

		public abstract string[] ToWorldGeographicReference(Point2D[] coordinates, int numOfDigits, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool rounding);

		public abstract Point2D[] FromWorldGeographicReference(string[] strings);

		public abstract string[] ToGlobalArea(Point2D[] coordinates);

		public abstract Point2D[] FromGlobalArea(string[] strings, GlobalAreaConversionModeFlags mode);

		public abstract string[] ToDegreeMinuteSecond(Point2D[] coordinates, int numOfDigits);

		public abstract Point2D[] FromDegreeMinuteSecond(string[] strings);

		public abstract string[] ToDegreeDecimalMinute(Point2D[] coordinates, int numOfDigits);

		public abstract Point2D[] FromDegreeDecimalMinute(string[] strings);

		public abstract string[] ToDecimalDegree(Point2D[] coordinates, int numOfDigits);

		public abstract Point2D[] FromDecimalDegree(string[] strings);

		/// <summary>
		/// The U1 return marshalling makes the result a one-byte value when it crosses a native
		/// boundary.
		/// </summary>
		[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
		public abstract bool IsPannable();

		public abstract Envelope2D GetPannableExtent();
	}
}
