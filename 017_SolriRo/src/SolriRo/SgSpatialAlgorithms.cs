using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.PE;


namespace SolriRo
{

	/// <summary>
	/// A double-precision x/y pair, passed in arrays to the shape generators below.
	/// </summary>
	public struct SgSimpleShapePoint
	{
		public SgSimpleShapePoint(double _x, double _y)
		{
			Set(_x, _y);
		}
		public void Set(double _x, double _y)
		{
			x = _x;
			y = _y;
		}
		public double x;
		public double y;
	};

#if SG_FACADE // left out of the build: every Module function it forwards to is missing
	/// <summary>
	/// Static facade over Module: each method forwards its arguments unchanged and returns Module's
	/// integer status code as is.
	/// </summary>
	public struct SG
	{
		public static int SgCoordRefIsEqual(SgCoordRefRecord coordRefA, SgCoordRefRecord coordRefB)
		{
			int nRet = Module.CoordRefIsEqual(coordRefA, coordRefB);
			return nRet;
		}

		public static int SgCoordRefIsEqualEx(SgCoordRefRecord coordRefA, SgCoordRefRecord coordRefB, int testCaseCode)
		{
			int nRet = Module.CoordRefIsEqualEx(coordRefA, coordRefB, testCaseCode);
			return nRet;
		}

		public static int SgCoordRefCreate(out SgCoordRefRecord rCoordRef)
		{
			int nRet = Module.CoordRefCreate(out rCoordRef);
			return nRet;
		}

		public static int SgCoordRefDuplicate(SgCoordRefRecord srcRef, SgCoordRefRecord tgtRef)
		{
			int nRet = Module.CoordRefDuplicate(srcRef, tgtRef);
			return nRet;
		}

		public static int SgCoordRefSetXY(SgCoordRefRecord coordRef, double falseX, double falseY, double xyUnits)
		{
			int nRet = Module.CoordRefSetXY(coordRef, falseX, falseY, xyUnits);
			return nRet;
		}

		public static int SgCoordRefGetXY(SgCoordRefRecord coordRef, ref double pFalseX, ref double pFalseY, ref double pXYUnits)
		{
			int nRet = Module.CoordRefGetXY(coordRef, ref pFalseX, ref pFalseY, ref pXYUnits);
			return nRet;
		}

		public static int SgCoordRefSetXYClusterTol(SgCoordRefRecord coordRef, double xyClusterTol)
		{
			int nRet = Module.CoordRefSetXYClusterTol(coordRef, xyClusterTol);
			return nRet;
		}

		public static int SgCoordRefSetMClusterTol(SgCoordRefRecord coordRef, double mClusterTol)
		{
			int nRet = Module.CoordRefSetMClusterTol(coordRef, mClusterTol);
			return nRet;
		}

		public static int SgCoordRefSetM(SgCoordRefRecord coordRef, double falseM, double mUnits)
		{
			int nRet = Module.CoordRefSetM(coordRef, falseM, mUnits);
			return nRet;
		}

		public static int SgCoordRefSetZ(SgCoordRefRecord coordRef, double falseZ, double zUnits)
		{
			int nRet = Module.CoordRefSetZ(coordRef, falseZ, zUnits);
			return nRet;
		}

		public static int SgCoordRefSetZClusterTol(SgCoordRefRecord coordRef, double zClusterTol)
		{
			int nRet = Module.CoordRefSetZClusterTol(coordRef, zClusterTol);
			return nRet;
		}

		public static int SgCoordRefSetPrecision(SgCoordRefRecord coordRef, int precision)
		{
			int nRet = Module.CoordRefSetPrecision(coordRef, precision);
			return nRet;
		}

		/// <summary>
		/// The out value is zeroed first so the caller receives 0 whenever Module leaves it
		/// untouched.
		/// </summary>
		public static int SgCoordRefGetPrecision(SgCoordRefRecord coordRef, out int precision)
		{
			precision = 0;
			int nRet = Module.CoordRefGetPrecision(coordRef, ref precision);
			return nRet;
		}

		public static int SgCoordRefSetCoordSys(SgCoordRefRecord coordRef, PeCoordsys cs)
		{
			int nRet = Module.CoordRefSetCoordSys(coordRef, cs);
			return nRet;
		}

		public static int SgCoordRefSetVertCs(SgCoordRefRecord coordRef, PeVertcs cs)
		{
			int nRet = Module.CoordRefSetVertCs(coordRef, cs);
			return nRet;
		}

		public static int SgCoordRefSetByDescription(SgCoordRefRecord coordRef, string pDescription)
		{
			int nRet = Module.CoordRefSetByDescription(coordRef, pDescription);
			return nRet;
		}

		public static int SgShapeAllocate(SgShapeRecord shape, int numPoints, int allocZeds, int allocMeasures)
		{
			int nRet = Module.ShapeAllocate(shape, numPoints, allocZeds, allocMeasures);
			return nRet;
		}

		public static int SgShapeCreate(SgCoordRefRecord coordRef, out SgShapeRecord pShape)
		{
			int nRet = Module.ShapeCreate(coordRef, out pShape);
			return nRet;
		}

		public static int SgShapeGetCoordRef(SgShapeRecord shape, SgCoordRefRecord coordRef)
		{
			int nRet = Module.ShapeGetCoordRef(shape, coordRef);
			return nRet;
		}

		public static int SgShapeFromBinary(byte[] binary_shape, out SgESRIBinaryShapeType shape_type, SgShapeRecord shape)
		{
			int nRet = Module.ShapeFromBinary(binary_shape, out shape_type, shape);
			return nRet;
		}

		/// <summary>
		/// binary_size is reset to 0 before the call; the forwarded argument order differs from
		/// this method's own parameter order.
		/// </summary>
		public static int SgShapeToBinary(byte[] binary_shape, int alloc_size, out int binary_size, SgShapeRecord shape)
		{
			binary_size = 0;
			int nRet = Module.ShapeToBinary(shape, alloc_size, ref binary_size, binary_shape);
			return nRet;
		}

		public static int SgShapeGetBinarySize(SgShapeRecord shape, ref int size)
		{
			int nRet = Module.ShapeGetBinarySize(shape, ref size);
			return nRet;
		}

		public static int SgShapeGetNumParts(SgShapeRecord shape, out int rNumParts, out int rNumSubParts)
		{
			int nRet = Module.ShapeGetNumParts(shape, out rNumParts, out rNumSubParts);
			return nRet;
		}

		public static int SgShapeIsContaining(SgShapeRecord primaryShape, SgShapeRecord secondaryShape)
		{
			int nRet = Module.ShapeIsContaining(primaryShape, secondaryShape);
			return nRet;
		}

		public static int SgShapeIsParametric(SgShapeRecord shape)
		{
			int nRet = Module.ShapeIsParametric(shape);
			return nRet;
		}

		public static int SgShapeIsCrossing(SgShapeRecord primaryShape, SgShapeRecord secondaryShape)
		{
			int nRet = Module.ShapeIsCrossing(primaryShape, secondaryShape);
			return nRet;
		}

		public static int SgShapeIsDisjoint(SgShapeRecord primaryShape, SgShapeRecord secondaryShape)
		{
			int nRet = Module.ShapeIsDisjoint(primaryShape, secondaryShape);
			return nRet;
		}

		public static int SgShapeIsEqual(SgShapeRecord primaryShape, SgShapeRecord secondaryShape)
		{
			int nRet = Module.ShapeIsEqual(primaryShape, secondaryShape);
			return nRet;
		}

		public static int SgShapeIsOverlapping(SgShapeRecord primaryShape, SgShapeRecord secondaryShape)
		{
			int nRet = Module.ShapeIsOverlapping(primaryShape, secondaryShape);
			return nRet;
		}

		public static int SgShapeIsTouching(SgShapeRecord primaryShape, SgShapeRecord secondaryShape)
		{
			int nRet = Module.ShapeIsTouching(primaryShape, secondaryShape);
			return nRet;
		}

		public static int SgShapeIsWithin(SgShapeRecord primaryShape, SgShapeRecord secondaryShape)
		{
			int nRet = Module.ShapeIsWithin(primaryShape, secondaryShape);
			return nRet;
		}

		/// <summary>
		/// rRelationResult is only assigned by Module; the value the caller passes in stays if
		/// Module leaves it untouched.
		/// </summary>
		public static int SgShapeRelation(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, int bStrict2D, string relationString, ref int rRelationResult)
		{
			int nRet = Module.ShapeRelation(primaryShape, secondaryShape, bStrict2D, relationString, ref rRelationResult);
			return nRet;
		}

		public static int SgShapeChangeCoordRef(SgShapeRecord srcShape, SgCoordRefRecord dstCoordRef, PeGeogtran geogTran, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeChangeCoordRef(srcShape, dstCoordRef, geogTran, tgtShape);
			return nRet;
		}

		public static int SgShapeClip(SgShapeRecord srcShape, ref SgShapeEnvelope extent, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeClip(srcShape, ref extent, tgtShape);
			return nRet;
		}

		public static int SgShapeGetExtent(SgShapeRecord shape, int partNum, ref SgShapeEnvelope Extent)
		{
			int nRet = Module.ShapeGetExtent(shape, partNum, ref Extent);
			return nRet;
		}

		public static int SgShapeGenerateRectangle(ref SgShapeEnvelope Extent, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeGenerateRectangle(ref Extent, tgtShape);
			return nRet;
		}

		public static int SgShapeDifference(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeDifference(primaryShape, secondaryShape, tgtShape);
			return nRet;
		}

		public static int SgShapeSymmetricalDifference(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeSymmetricalDifference(primaryShape, secondaryShape, tgtShape);
			return nRet;
		}

		/// <summary>
		/// The result array comes from Module; how many shapes it holds is decided there.
		/// </summary>
		public static int SgShapeIntersect(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, out SgShapeRecord[] pResultShapes)
		{
			int nRet = Module.ShapeIntersect(primaryShape, secondaryShape, out pResultShapes);
			return nRet;
		}

		public static int SgShapeGeneratePoint(int numPoints, SgSimpleShapePoint[] pPoints, double[] pZeds, double[] pMeasures, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeGeneratePoint(numPoints, pPoints, pZeds, pMeasures, tgtShape);
			return nRet;
		}

		public static int SgShapeGenerateLine(int numPoints, int numParts, int[] pPartOffsets, SgSimpleShapePoint[] pPoints, double[] pZeds, double[] pMeasures, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeGenerateLine(numPoints, numParts, pPartOffsets, pPoints, pZeds, pMeasures, tgtShape);
			return nRet;
		}

		public static int SgShapeGetNumPoints(SgShapeRecord shape, int partNum, int subPartNum, out int rNumPoints)
		{
			int nRet = Module.ShapeGetNumPoints(shape, partNum, subPartNum, out rNumPoints);
			return nRet;
		}

		public static int SgShapeGeneratePolygon(int numPoints, int numParts, int[] pPartOffsets, SgSimpleShapePoint[] pPoints, double[] pZeds, double[] pMeasures, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeGeneratePolygon(numPoints, numParts, pPartOffsets, pPoints, pZeds, pMeasures, tgtShape);
			return nRet;
		}

		public static int SgsShapeGenerateCleanPolygon(int numPoints, int numParts, int[] pPartOffsets, SgSimpleShapePoint[] pPoints, double[] pZeds, double[] pMeasures, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeGenerateCleanPolygon(numPoints, numParts, pPartOffsets, pPoints, pZeds, pMeasures, tgtShape);
			return nRet;
		}

		public static int SgsShapeGenerateCleanSimpleLine(int numPoints, int numParts, int[] pPartOffsets, SgSimpleShapePoint[] pPoints, double[] pZeds, double[] pMeasures, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeGenerateCleanSimpleLine(numPoints, numParts, pPartOffsets, pPoints, pZeds, pMeasures, tgtShape);
			return nRet;
		}

		public static int SgShapeUnion(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, SgShapeRecord resultShape)
		{
			int nRet = Module.ShapeUnion(primaryShape, secondaryShape, resultShape);
			return nRet;
		}

		public static int SgShapeGenerateBuffer(SgShapeRecord srcShape, double distance, int maxPoints, SgShapeRecord tgtShape)
		{
			int nRet = Module.ShapeGenerateBuffer(srcShape, distance, maxPoints, tgtShape);
			return nRet;
		}

		public static int SgShapeCalculateDistance(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, ref double pDistance, int insideTest)
		{
			int nRet = Module.ShapeCalculateDistance(primaryShape, secondaryShape, ref pDistance, insideTest);
			return nRet;
		}
	}
#endif

	/// <summary>
	/// Integer point with z and m; converting to SgSimpleIntPoint keeps only x and y.
	/// </summary>
	internal struct SgIntPoint
	{
		public long x;
		public long y;
		public long z, m;
		public static implicit operator SgSimpleIntPoint(SgIntPoint p)
		{
			SgSimpleIntPoint ip = new SgSimpleIntPoint();
			{
				ip.x = p.x;
				ip.y = p.y;
			};
			return ip;
		}
	};
	
	/// <summary>
	/// Equality compares x and y only, so two points with different z or m that went through this
	/// type compare equal.
	/// </summary>
	internal struct SgSimpleIntPoint
	{
		public long x;
		public long y;
		public static bool operator==(SgSimpleIntPoint r, SgSimpleIntPoint l)
		{
			return r.x == l.x && r.y == l.y;
		}
		public static bool operator!=(SgSimpleIntPoint r, SgSimpleIntPoint l)
		{
			return r.x != l.x || r.y != l.y;
		}
		/// <summary>
		/// Widening back to SgIntPoint leaves z and m at 0.
		/// </summary>
		public static implicit operator SgIntPoint(SgSimpleIntPoint p)
		{
			SgIntPoint ip = new SgIntPoint();
			{
				ip.x = p.x;
				ip.y = p.y;
			};
			return ip;
		}
	};

	internal class SgParametricShape
	{
		public SgParametricShapeType parametricShapeType;
		public ushort flags;
		/// <summary>
		/// ellipse and circle share offset 0, so only the member matching parametricShapeType holds
		/// meaningful data.
		/// </summary>
		[StructLayout(LayoutKind.Explicit, Pack = 8)]
		public struct ShapeParameters
		{
			[FieldOffset(0)]
			public SgEllipse ellipse;
			[FieldOffset(0)]
			public SgCircle circle;
		}
		public ShapeParameters parameters;
	}

	/// <summary>
	/// Views a point array as one flat coordinate list: even index gives x, odd gives y of point
	/// i/2. Example: index 5 gives pt[2].y.
	/// </summary>
	internal struct SgCoordinateArrayAdapter
	{
		public SgCoordinateArrayAdapter(SgSimpleIntPoint[] a)
		{
			m_a = a;
		}

		public long op_Subscript(int i)
		{
			bool y = (i & 1) != 0;
			int xy = i >> 1;
			long res = y ? m_a[xy].y : m_a[xy].x;
			return res;
		}

		public SgSimpleIntPoint[] m_a;
	};

	/// <summary>
	/// Orders points by x, then y, so equal points end up next to each other after sorting.
	/// </summary>
	internal class SgSimpleIntPoint_Sorter : IComparer<SgSimpleIntPoint>
	{
		public virtual int Compare(SgSimpleIntPoint _p1, SgSimpleIntPoint _p2)
		{
			if (_p1.x < _p2.x) return -1;
			else if (_p1.x > _p2.x) return 1;
			else if (_p1.y < _p2.y) return -1;
			else if (_p1.y > _p2.y) return 1;
			else return 0;
		}
	};

	/// <summary>
	/// Same x-then-y order, with PointPosition breaking ties so points at the same location keep a
	/// fixed order.
	/// </summary>
	internal class POINT_REF_Sorter : IComparer<PointReference>
	{
		public virtual int Compare(PointReference pr1, PointReference pr2)
		{
			if (pr1.Point.x < pr2.Point.x) return -1;
			else if (pr1.Point.x > pr2.Point.x) return 1;
			else if (pr1.Point.y < pr2.Point.y) return -1;
			else if (pr1.Point.y > pr2.Point.y) return 1;
			else if (pr1.PointPosition < pr2.PointPosition) return -1;
			else if (pr1.PointPosition > pr2.PointPosition) return 1;
			else return 0;
		}
	};

	/// <summary>
	/// Linked list of sorted point references, each covering the part range partStart to partEnd.
	/// </summary>
	internal class SgSortStore
	{

		public int partStart, partEnd;
		public PointReference[] sortArray;
		public int rangeSize;
		public SgSortStore next;
	};

	public class SgCoordRefRecord
	{

		internal int active;
		internal double falseX, falseY, xyUnits, xyCRound, xyHalfSU;
		internal double falseZ, zUnits, zCRound, zHalfSU;
		internal double falseM, mUnits, mCRound, mHalfSU;
		internal PeCoordsys cs;
		internal string projection_str;
		internal int srId;
		internal int object_flags;
		internal int local_flags;
		internal double xyClusterTol, zClusterTol, mClusterTol;
		internal PeVertcs vcs;
	}

	public class SgShapeRecord
	{
		internal int active;
		internal int layer;
		internal uint fid;
		internal int numofpts;
		internal short entity;
		internal ENVELOPE win;
		internal long minz;
		internal long maxz;
		internal long min_measure;
		internal long max_measure;
		internal double area;
		internal double len;
		internal SgSimpleIntPoint[] pt;
		internal long[] zpt;
		internal long[] mval;
		internal int alloc_size;
		internal short status_mask;
		internal SgCoordRefRecord coord_ref;
		internal SgParametricShape param_shape;
		internal SgSortStore stored_sorts;

		/// <summary>
		/// Shallow copy: the point, z and m arrays, coord_ref, param_shape and stored_sorts become
		/// shared with r, not duplicated.
		/// </summary>
		internal void op_Assign(SgShapeRecord r)
		{
			active = r.active;
			layer = r.layer;
			fid = r.fid;
			numofpts = r.numofpts;
			entity = r.entity;
			win = r.win;
			minz = r.minz;
			maxz = r.maxz;
			min_measure = r.min_measure;
			max_measure = r.max_measure;
			area = r.area;
			len = r.len;
			pt = r.pt;
			zpt = r.zpt;
			mval = r.mval;
			alloc_size = r.alloc_size;
			status_mask = r.status_mask;
			coord_ref = r.coord_ref;
			param_shape = r.param_shape;
			stored_sorts = r.stored_sorts;
		}
	}

	internal class OVERLAYINFO
	{
		public SgShapeRecord common_area, primary_remainder, secondary_remainder;
	};
	internal class INTERSECTION
	{
		public SgShapeRecord feat;
		public ValueType line;
		public SgSimpleIntPoint pt;
	};
	/// <summary>
	/// Eight 3x3 dimension matrices, each paired with one entry of mask.
	/// </summary>
	internal class SgsHybridRelation
	{
		public int[][,] sectdims;
		public int[] mask;
		public SgsHybridRelation()
		{
			mask = new int[8];
			sectdims = new int[8][,];
			for (int i = 0; i < 8; i++)
			{
				sectdims[i] = new int[3, 3];
			}
		}
	};

	internal class SE_FEATURESPEC
	{
		public SgShapeRecord feat;
		public SE_PATH[] _paths; public int ifirstpath, ilastpath;
		public SE_GROUP[] _groups; public int ifirstgroup, ilastgroup;
		public SE_SHELL[] _shells; public int ifirstshell, ilastshell;
		public int parts;
		public int shells, paths, groups;
	};

	internal abstract class linetestdatabase
	{
		public abstract int linetest(ref SE_COMPLINE compLine);
	};

	internal class SE_CIRCLE_TEMPLATE
	{
		public int rays;
		public SE_TEMPLATE_VECTOR[] vect;
	};
}
