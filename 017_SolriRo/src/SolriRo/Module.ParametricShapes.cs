/*
 * Computes geometry for circle and ellipse parametric shapes held on a shape record: envelope,
 * area, length, perimeter, point and part counts, and Z and measure extents. It also densifies
 * those shapes into closed point rings, assembles overlay shells into one output record, and
 * provides small point, segment and arc helpers. The parametric queries first test
 * Sg_ShouldHandleAsMultiPatch and then switch on the parametric type. Flag bit 1 controls Z values
 * and flag bit 2 controls measures. The evaluation entry densifies through
 * Sg_ParametricShapeToMultiPatch, which reads param_shape, and only afterwards releases the
 * parametric data. Results are int codes: 0 on the success paths and negative values from the
 * checks.
 */
using System;
using SolriRo.overlay;

namespace SolriRo
{
	/// <exclude/>
    internal partial class Module
	{
		/// <summary>
		/// Builds newf from the overlay shells in mem, walking shellbase from the top index down.
		/// Each shell with positive area starts a ring. Negative-area shells whose shellno equals
		/// that outer shell's index follow it as holes, so a hole is only picked up if it sits
		/// below its outer shell in shellbase. Zero-area shells are never used. Always returns 0.
		/// </summary>
		internal static int AssembleShell(SgShapeRecord newf, OVDATA mem)
		{
			int i, f, k;
			newf.numofpts = 0;
			newf.area = 0;
			// Starts the envelope with mins at Int64.MaxValue, so the first shell's window
			// replaces them in the comparisons below.
			InitEnv(ref newf.win); 
			// k is the next free slot in newf.pt and stays equal to numofpts throughout.
			k = 0;
			for (i = mem.ishelltop - 1; i >= 0; i--)
			{
				SE_SHELL shellptr = mem.shellbase[i];
                if (shellptr.area <= 0) continue;
				uint shellno = (uint)i;
				// The first ring sets entity 8. Every later ring is preceded by a (-1, 0) marker
				// point, which is counted in numofpts, and switches entity to 264.
				if (k == 0)
				{
					newf.entity = 8;
				} 
				else
				{
					newf.pt[k].x = -1;
					newf.pt[k].y = 0;
					k++;
					newf.numofpts++;
					newf.entity = 264;
				}
				if (newf.win.minx > shellptr.win.minx)
					newf.win.minx = shellptr.win.minx;
				if (newf.win.maxx < shellptr.win.maxx)
					newf.win.maxx = shellptr.win.maxx;
				if (newf.win.miny > shellptr.win.miny)
					newf.win.miny = shellptr.win.miny;
				if (newf.win.maxy < shellptr.win.maxy)
					newf.win.maxy = shellptr.win.maxy;
				// The index range is inclusive, so ifirst 10 and ilast 14 copy 5 points.
				var npts = shellptr.ilast - shellptr.ifirst + 1;
				// The a field picks the source buffer: 0 copies from mem.pf, 1 from mem.sf and 2
				// from mem.stringbase. Any other value copies nothing but still advances k and
				// numofpts by npts.
				switch (shellptr.a)
				{
					case 0:
						Array.Copy(mem.pf.feat.pt, shellptr.ifirst, newf.pt, k, npts);
						break;
					case 1:
						Array.Copy(mem.sf.feat.pt, shellptr.ifirst, newf.pt, k, npts);
						break;
					case 2:
						Array.Copy(mem.stringbase, shellptr.ifirst, newf.pt, k, npts);
						break;
				}
				// Outer areas are positive and hole areas negative, so the running sum nets the
				// holes out; an outer of 100 with one hole of -30 gives 70.
				newf.area += shellptr.area;
				newf.numofpts += npts;
				k += npts;
				// Only indices below i are searched for holes of this shell.
				for (f = i - 1; f >= 0; f--)
				{
					SE_SHELL shellptr2 = mem.shellbase[f];
					if (shellptr2.shellno != shellno
						|| shellptr2.area >= 0)
						continue;
					npts = shellptr2.ilast - shellptr2.ifirst + 1;
					switch (shellptr2.a)
					{
						case 0:
							Array.Copy(mem.pf.feat.pt, shellptr2.ifirst, newf.pt, k, npts);
							break;
						case 1:
							Array.Copy(mem.sf.feat.pt, shellptr2.ifirst, newf.pt, k, npts);
							break;
						case 2:
							Array.Copy(mem.stringbase, shellptr2.ifirst, newf.pt, k, npts);
							break;
					}
					newf.area += shellptr2.area;
					newf.numofpts += npts;
					k += npts;
				}
			}
			// Z is zeroed for every assembled point, including the marker points.
			if (newf.zpt != null)
				Array.Clear(newf.zpt, 0, newf.numofpts);
			if (newf.mval != null)
			{
				long measure = -1;
				FillMeasure(newf.mval, ref measure);
			}
			return 0;
		}
		/// <summary>
		/// Reverses in place the `points` consecutive elements starting at i0 by swapping from both
		/// ends inward. With i0 2 and points 4, elements 2..5 become 5,4,3,2. A count of 0 or 1
		/// leaves the array unchanged.
		/// </summary>
		internal static void Swap_LongArray(SgSimpleIntPoint[] pts, int i0, int points)
		{
			int i, j;
			SgSimpleIntPoint ss;
			ss = new SgSimpleIntPoint();
			i = i0;
			j = i + points - 1;
			while (i < j)
			{
			    ss = pts[i];
			    pts[i] = pts[j];
			    pts[j] = ss;
			    i++;
			    j--;
			}
		}
		/// <summary>
		/// Resizes a to newSize, keeping the leading min(newSize, old length) points. On Windows CE
		/// it copies into a fresh array by hand; on other platforms it uses Array.Resize through
		/// ReallocateLongArray.
		/// </summary>
		internal static void SgLArrayResize(ref SgSimpleIntPoint[] a, int newSize)
		{
			if (Environment.OSVersion.Platform == PlatformID.WinCE)
			{
				SgSimpleIntPoint[] b = new SgSimpleIntPoint[newSize];
				System.Array.Copy(a, b, Math.Min(newSize, a.Length));
				a = b;
			} 
			else
			{
				ReallocateLongArray(ref a, newSize);
			}
		}
		internal static void ReallocateLongArray(ref SgSimpleIntPoint[] a, int newSize)
		{
			Array.Resize(ref a, newSize);
		}
		/// <summary>
		/// Writes the 2D window, Z range and measure range of a circle or ellipse into shape and
		/// returns 0. It returns -2000 when the shape fails the multipatch test or has no
		/// parametric info, and -2004 for any other type; in those cases shape is left unchanged.
		/// </summary>
		internal static int Sg_ParametricShapeEnvelope(SgShapeRecord shape)
		{
			double a = default(double), b = default(double), c = default(double), d = default(double);
			int rc;
			double m, n, p, q;
			ENVELOPE env;
			SgIntPoint center;
			center = new SgIntPoint();
			env = new ENVELOPE();
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				rc = -2000;
			} 
			else if (shape.param_shape == null)
			{
				rc = -2000;
			} 
			else
			{
				switch (shape.param_shape.parametricShapeType)
				{
					case SgParametricShapeType.eSgParametricShapeTypeCircle:
					{
                        d = shape.param_shape.parameters.circle.radius;
                        center = shape.param_shape.parameters.circle.centerPoint;
						// Casting to long truncates toward zero. With center (100, 50) and radius
						// 10.7, the window is x 89..110 and y 39..60.
						env.minx = (long)(center.x - d);
						env.miny = (long)(center.y - d);
						env.maxx = (long)(center.x + d);
						env.maxy = (long)(center.y + d);
						shape.win = env;
						// Flag bit 1 gives the shape the center's Z as a flat range; without it, Z
						// is 0. Bit 2 likewise copies the center's measure; otherwise -1 marks
						// both ends.
						if ((shape.param_shape.flags & 1) != 0)
						{
							shape.minz = center.z;
							shape.maxz = center.z;
						} 
						else
						{
							shape.minz = 0;
							shape.maxz = 0;
						}
						if ((shape.param_shape.flags & 2) != 0)
						{
							shape.min_measure = center.m;
							shape.max_measure = center.m;
						} 
						else
						{
							shape.min_measure = -1;
							shape.max_measure = -1;
						}
						rc = 0;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeEllipse:
					{
						c = (double)shape.param_shape.parameters.ellipse.semiMajorAxis;
						b = (double)shape.param_shape.parameters.ellipse.semiMinorAxis;
                        a = (double)shape.param_shape.parameters.ellipse.angleOfRotation;
                        center = shape.param_shape.parameters.ellipse.centerPoint;
						// m is the half-width and n the half-height of the rotated ellipse.
						// double.Epsilon is the smallest positive double, so this shortcut
						// effectively needs a tangent of exactly 0, as for rotation 0, where the
						// axes are aligned.
						if (Math.Abs(Math.Tan(a)) <= double.Epsilon)
						{
							m = c;
							n = b;
						} 
						else
						{
							// q and p are the parameter angles at which x and y reach their
							// extremes, and m and n evaluate the rotated ellipse there. With
							// semi-major 10, semi-minor 5 and rotation pi/2, q is about -pi/2 and
							// p about 0. That gives m about 5 and n about 10, a box 10 wide and 20
							// tall.
							q = - Math.Atan(b * Math.Tan(a) / c);
							p = Math.Atan(b / Math.Tan(a) / c);
							m = c * Math.Cos(q) * Math.Cos(a) - b * Math.Sin(q) * Math.Sin(a);
							n = c * Math.Cos(p) * Math.Sin(a) + b * Math.Sin(p) * Math.Cos(a);
						}
						// Abs is taken because m or n can come out negative depending on the
						// quadrant of the rotation.
						env.minx = (long)(center.x - Math.Abs(m));
						env.miny = (long)(center.y - Math.Abs(n));
						env.maxx = (long)(center.x + Math.Abs(m));
						env.maxy = (long)(center.y + Math.Abs(n));
						shape.win = env;
						if ((shape.param_shape.flags & 1) != 0)
						{
							shape.minz = center.z;
							shape.maxz = center.z;
						} 
						else
						{
							shape.minz = 0;
							shape.maxz = 0;
						}
						if ((shape.param_shape.flags & 2) != 0)
						{
							shape.min_measure = center.m;
							shape.max_measure = center.m;
						} 
						else
						{
							shape.min_measure = -1;
							shape.max_measure = -1;
						}
						rc = 0;
						break;
					}
					default:
						rc = -2004;
						break;
				}
			}
			return rc;
		}
		/// <summary>
		/// A circle's area is pi r squared and an ellipse's is pi times both semi-axes; radius 2
		/// gives about 12.566. Every other case returns 0 rather than an error code, including a
		/// shape that fails the multipatch test or has no parametric info.
		/// </summary>
		internal static double Sg_ParametricShapeArea(SgShapeRecord shape)
		{
			double area;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				area = 0;
			} 
			else if (shape.param_shape == null)
			{
				area = 0;
			} 
			else
			{
				double radius, semiMajorAxis, semiMinorAxis;
				switch (shape.param_shape.parametricShapeType)
				{
					case SgParametricShapeType.eSgParametricShapeTypeCircle:
					{
                        radius = shape.param_shape.parameters.circle.radius;
						area = Math.PI * radius * radius;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeEllipse:
					{
						semiMajorAxis = (double)shape.param_shape.parameters.ellipse.semiMajorAxis;
						semiMinorAxis = (double)shape.param_shape.parameters.ellipse.semiMinorAxis;
						area = Math.PI * semiMajorAxis * semiMinorAxis;
						break;
					}
					default:
						area = 0;
						break;
				}
			}
			return area;
		}
		/// <summary>
		/// A circle's length is 2 pi r. For an ellipse, length2 is three times the squared ratio
		/// (a-b)/(a+b) and feeds a closed-form approximation. Equal axes make length2 0, which
		/// reduces the formula to 2 pi a, matching the circle.
		/// </summary>
		internal static double Sg_ParametricShapeLength(SgShapeRecord shape)
		{
			double length;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				length = 0;
			} 
			else if (shape.param_shape == null)
			{
				length = 0;
			} 
			else
			{
				double radius, semiMajorAxis, semiMinorAxis;
				switch (shape.param_shape.parametricShapeType)
				{
					case SgParametricShapeType.eSgParametricShapeTypeCircle:
					{
                        radius = shape.param_shape.parameters.circle.radius;
						length = 2 * Math.PI * radius;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeEllipse:
					{
						semiMajorAxis = (double)shape.param_shape.parameters.ellipse.semiMajorAxis;
						semiMinorAxis = (double)shape.param_shape.parameters.ellipse.semiMinorAxis;
						double length2 = 3 * ((semiMajorAxis - semiMinorAxis) / (semiMajorAxis + semiMinorAxis)) * ((semiMajorAxis - semiMinorAxis) / (semiMajorAxis + semiMinorAxis));
						length = Math.PI * (semiMajorAxis + semiMinorAxis) * (1 + length2 / (10 + Math.Sqrt(4 - length2)));
						break;
					}
					default:
						length = 0;
						break;
				}
			}
			return length;
		}
		/// <summary>
		/// Reports the curve length only when flag bit 1 is set. Otherwise it returns 0, as it also
		/// does for a failed multipatch test or missing parametric info.
		/// </summary>
		internal static double Sg_ParametricShapePerimeter(SgShapeRecord shape)
		{
			double perimeter;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				perimeter = 0;
			} 
			else if (shape.param_shape == null)
			{
				perimeter = 0;
			} 
			else if ((shape.param_shape.flags & 1) == 0)
			{
				perimeter = 0;
			} 
			else
			{
				perimeter = Sg_ParametricShapeLength(shape);
			}
			return perimeter;
		}
		/// <summary>
		/// Replaces the shape's points with a closed ring of numberOfPoints vertices on the circle,
		/// the last repeating the first. ShpAllocateExtent first reserves room for the points, plus
		/// Z when flag bit 1 is set and measures when bit 2 is set. param_shape is read without a
		/// null check, so the caller must have checked it, as Sg_ParametricShapeToMultiPatch does.
		/// </summary>
		internal static int Sg_EvaluateAsCircle(SgShapeRecord tgtShape)
		{
			int np;
			double angle;
			int partNum;
			int subPartNum;
			int rc;
			double dAngle, radius;
			SgIntPoint center;
			center = new SgIntPoint();
			np = tgtShape.param_shape.parameters.circle.numberOfPoints;
			if ((tgtShape.param_shape.flags & 1) != 0)
			{
				partNum = 1;
			} 
			else
			{
				partNum = 0;
			}
			if ((tgtShape.param_shape.flags & 2) != 0)
			{
				subPartNum = 1;
			} 
			else
			{
				subPartNum = 0;
			}
			rc = ShpAllocateExtent(tgtShape, np, partNum, subPartNum);
			if (0 != rc)
			{
				return rc;
			}
			// np - 1 distinct vertices split the full turn, starting at angle 2 pi and stepping to
			// decreasing angles (clockwise with y pointing up). With np 5 the vertices sit at
			// (r,0), (0,-r), (-r,0) and (0,r) relative to the center, then the first point
			// repeats.
			dAngle = (2 * Math.PI) / (np - 1);
			angle = 2 * Math.PI;
			radius = (double)tgtShape.param_shape.parameters.circle.radius;
			center = tgtShape.param_shape.parameters.circle.centerPoint;
			for (var i = 0; i < np - 1; i++)
			{
				tgtShape.pt[i].x = (long)(Math.Cos(angle) * radius + center.x);
				tgtShape.pt[i].y = (long)(Math.Sin(angle) * radius + center.y);
				angle -= dAngle;
			}
			// The closing vertex copies the first one exactly instead of recomputing it, so the
			// ring closes without rounding drift.
			tgtShape.pt[np - 1].x = tgtShape.pt[0].x;
			tgtShape.pt[np - 1].y = tgtShape.pt[0].y;
			tgtShape.numofpts = np;
			tgtShape.entity = 8;
			// Every vertex, including the closing one, gets the center's Z; measures below follow
			// the same rule.
			if (partNum != 0)
			{
				for (var i = 0; i < np; i++)
				{
					tgtShape.zpt[i] = center.z;
				}
			}
			if (subPartNum != 0)
			{
				for (var i = 0; i < np; i++)
				{
					tgtShape.mval[i] = center.m;
				}
			}
			return rc;
		}
		/// <summary>
		/// Uses the same ring layout and allocation as the circle version, then calls
		/// Sg_AdjustArcPolyEnv on the result. Its -2000 and -2008 results are reported as -2004;
		/// other nonzero codes pass through.
		/// </summary>
		internal static int Sg_EvaluateAsEllipse(SgShapeRecord tgtShape)
		{
			int np;
			double i, angle, rx, px, py, cosd, semiMinorAxis, semiMajorAxis;
            double angleOfRotation;
			int partNum, subPartNum;
			double nx, ii;
			double sind;
			int rc;
			SgIntPoint center;
			center = new SgIntPoint();
			np = tgtShape.param_shape.parameters.ellipse.numberOfPoints;
			if ((tgtShape.param_shape.flags & 1) != 0)
			{
				partNum = 1;
			} 
			else
			{
				partNum = 0;
			}
			if ((tgtShape.param_shape.flags & 2) != 0)
			{
				subPartNum = 1;
			} 
			else
			{
				subPartNum = 0;
			}
			rc = ShpAllocateExtent(tgtShape, np, partNum, subPartNum);
			if (0 != rc)
			{
				return rc;
			}
			// sind and cosd hold the sine and cosine of the step 2pi/(np-1). The pair (angle, px)
			// starts at (1, 0) and is rotated by one step each iteration, so it stays the cosine
			// and sine of the current parameter t without calling Cos or Sin per vertex.
			sind = (2 * Math.PI) / (np - 1);
			cosd = Math.Cos(sind);
			sind = Math.Sin(sind);
			angle = 1;
			px = 0;
			angleOfRotation = (double)tgtShape.param_shape.parameters.ellipse.angleOfRotation;
			semiMajorAxis = (double)tgtShape.param_shape.parameters.ellipse.semiMajorAxis;
			semiMinorAxis = (double)tgtShape.param_shape.parameters.ellipse.semiMinorAxis;
			center = tgtShape.param_shape.parameters.ellipse.centerPoint;
			for (var j = 0; j < np - 1; j++)
			{
				// (rx, ii) is the unrotated ellipse point (a cos t, b sin t), turned into radius
				// nx and a polar angle that is subtracted from angleOfRotation. At t 0 with
				// semi-major 10 and rotation 0, the vertex is center + (10, 0). At t pi/2 it is
				// center + (0, -b), so the vertices advance clockwise like the circle's.
				rx = semiMajorAxis * angle;
				ii = semiMinorAxis * px;
				i = angleOfRotation - Math.Atan2(ii, rx);
				nx = Math.Sqrt(rx * rx + ii * ii);
				tgtShape.pt[j].x = (long)(Math.Cos(i) * nx + center.x);
				tgtShape.pt[j].y = (long)(Math.Sin(i) * nx + center.y);
				py = angle * cosd - px * sind;
				px = px * cosd + angle * sind;
				angle = py;
			}
			tgtShape.pt[np - 1].x = tgtShape.pt[0].x;
			tgtShape.pt[np - 1].y = tgtShape.pt[0].y;
			tgtShape.numofpts = np;
			tgtShape.entity = 8;
			if (partNum != 0)
			{
				for (var j = 0; j < np; j++)
				{
					tgtShape.zpt[j] = center.z;
				}
			}
			if (subPartNum != 0)
			{
				for (var j = 0; j < np; j++)
				{
					tgtShape.mval[j] = center.m;
				}
			}
			rc = Sg_AdjustArcPolyEnv(tgtShape);
			if (0 != rc)
			{
				if (-2000 == rc)
				{
					rc = -2004;
				} 
				else if (-2008 == rc)
				{
					rc = -2004;
				}
				return rc;
			}
			return (int)rc;
		}
		/// <summary>
		/// Densifies a parametric shape into points. On success it frees the parametric info and
		/// clears param_shape; that must come after the conversion, which reads param_shape. The
		/// FreeZ, FreeMeasure and FreeIds calls run whether or not the conversion succeeded, and
		/// its code is returned. A shape that fails the multipatch test returns 0 untouched.
		/// </summary>
		internal static int EsriParametricParametricShapeInfo_Evaluate(SgShapeRecord shape)
		{
			int rc;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				return 0;
			}
			rc = Sg_ParametricShapeToMultiPatch(shape);
			if (0 == rc)
			{
				EsriParametricParametricShapeInfo_Free(shape, 0);
				shape.param_shape = null;
			}
			EsriParametricParametricShapeInfo_FreeZ(shape, 0);
			EsriParametricParametricShapeInfo_FreeMeasure(shape, 0);
			EsriParametricParametricShapeInfo_FreeIds(shape, 0);
			return rc;
		}
		/// <summary>
		/// Dispatches to the circle or ellipse evaluator. It returns 0 without work when the shape
		/// fails the multipatch test, when IsEmpty reports nonzero, or when the type is Undefined,
		/// and -2004 for other types. Only a successful evaluation calls SetIsEmpty with 1.
		/// </summary>
		internal static int Sg_ParametricShapeToMultiPatch(SgShapeRecord shape)
		{
			int rc;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				return 0;
			}
			if (EsriParametricParametricShapeInfo_IsEmpty(shape) != 0)
			{
				return 0;
			}
			switch (shape.param_shape.parametricShapeType)
			{
				case SgParametricShapeType.eSgParametricShapeTypeUndefined:
				{
					rc = 0;
					break;
				}
				case SgParametricShapeType.eSgParametricShapeTypeCircle:
				{
					rc = Sg_EvaluateAsCircle(shape);
					break;
				}
				case SgParametricShapeType.eSgParametricShapeTypeEllipse:
				{
					rc = Sg_EvaluateAsEllipse(shape);
					break;
				}
				default:
				{
					rc = -2004;
					break;
				}
			}
			if (0 == rc)
			{
				EsriParametricParametricShapeInfo_SetIsEmpty(shape, 1);
			}
			return rc;
		}
		/// <summary>
		/// Reports the number of points a circle or ellipse densifies to, taken straight from
		/// numberOfPoints. partNum and subPartNum must each be 0 or 1; otherwise -2005 is returned
		/// before rNumPoints is written. Shapes that fail the multipatch test, and Undefined ones,
		/// report 0 points with code 0. Other types give -2004 and leave rNumPoints unchanged.
		/// </summary>
		internal static int EsriParametricParametricShapeInfo_GetPointCount(SgShapeRecord shape, int partNum, int subPartNum, ref int rNumPoints)
		{
			int rc;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				rNumPoints = 0;
				rc = 0;
			} 
			else
			{
				switch (shape.param_shape.parametricShapeType)
				{
					case SgParametricShapeType.eSgParametricShapeTypeUndefined:
					{
						rNumPoints = 0;
						rc = 0;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeCircle:
					{
						if (partNum != 0 && partNum != 1)
						{
							return -2005;
						}
						if (subPartNum != 0 && subPartNum != 1)
						{
							return -2005;
						}
                        rNumPoints = shape.param_shape.parameters.circle.numberOfPoints;
						rc = 0;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeEllipse:
					{
						if (partNum != 0 && partNum != 1)
						{
							return -2005;
						}
						if (subPartNum != 0 && subPartNum != 1)
						{
							return -2005;
						}
                        rNumPoints = shape.param_shape.parameters.ellipse.numberOfPoints;
						rc = 0;
						break;
					}
					default:
						rc = -2004;
						break;
				}
			}
			return rc;
		}
		/// <summary>
		/// A circle or ellipse always counts as one part with one subpart. Shapes that fail the
		/// multipatch test, and Undefined ones, report 0 and 0.
		/// </summary>
		internal static int EsriParametricParametricShapeInfo_GetPartCount(SgShapeRecord shape, ref int rNumParts, ref int rNumSubParts)
		{
			int rc;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				rNumParts = 0;
				rNumSubParts = 0;
				rc = 0;
			} 
			else
			{
				switch (shape.param_shape.parametricShapeType)
				{
					case SgParametricShapeType.eSgParametricShapeTypeUndefined:
					{
						rNumParts = 0;
						rNumSubParts = 0;
						rc = 0;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeCircle:
					{
						rNumParts = 1;
						rNumSubParts = 1;
						rc = 0;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeEllipse:
					{
						rNumParts = 1;
						rNumSubParts = 1;
						rc = 0;
						break;
					}
					default:
						rc = -2004;
						break;
				}
			}
			return rc;
		}
		/// <summary>
		/// Follows the point-count rules: partNum must be 0 or 1, and a circle or ellipse part
		/// holds exactly one subpart.
		/// </summary>
		internal static int EsriParametricParametricShapeInfo_GetSubPartCount(SgShapeRecord shape, int partNum, ref int rNumSubParts)
		{
			int rc;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				rNumSubParts = 0;
				rc = 0;
			} 
			else
			{
				switch (shape.param_shape.parametricShapeType)
				{
					case SgParametricShapeType.eSgParametricShapeTypeUndefined:
					{
						rNumSubParts = 0;
						rc = 0;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeCircle:
					{
						if (partNum != 0 && partNum != 1)
						{
							return -2005;
						}
						rNumSubParts = 1;
						rc = 0;
						break;
					}
					case SgParametricShapeType.eSgParametricShapeTypeEllipse:
					{
						if (partNum != 0 && partNum != 1)
						{
							return -2005;
						}
						rNumSubParts = 1;
						rc = 0;
						break;
					}
					default:
						rc = -2004;
						break;
				}
			}
			return (int)rc;
		}
		/// <summary>
		/// Unlike the count queries, a shape failing the multipatch test gives -2004 here instead
		/// of zeros, as does the Undefined type. partNum 0 and 1 both reach Sg_ParametricShapeZInfo
		/// as part 0.
		/// </summary>
		internal static int EsriParametricParametricShapeInfo_GetPartZExtent(SgShapeRecord shape, int partNum, ref double pMinZ, ref double pMaxZ)
		{
			int rc;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				return -2004;
			}
			switch (shape.param_shape.parametricShapeType)
			{
				case SgParametricShapeType.eSgParametricShapeTypeCircle:
				{
					if (partNum != 0 && partNum != 1)
					{
						return -2005;
					}
					rc = Sg_ParametricShapeZInfo(shape, 0, ref pMinZ, ref pMaxZ);
					break;
				}
				case SgParametricShapeType.eSgParametricShapeTypeEllipse:
				{
					if (partNum != 0 && partNum != 1)
					{
						return -2005;
					}
					rc = Sg_ParametricShapeZInfo(shape, 0, ref pMinZ, ref pMaxZ);
					break;
				}
				default:
					rc = -2004;
					break;
			}
			return (int)rc;
		}
		/// <summary>
		/// Mirrors the Z extent query for measures, mapping partNum 0 or 1 to part 0 of
		/// Sg_ParametricShapeMeasureInfo.
		/// </summary>
		internal static int EsriParametricParametricShapeInfo_GetMeasureExtent(SgShapeRecord shape, int partNum, ref double pMinMeasure, ref double pMaxMeasure)
		{
			int rc;
			if (Sg_ShouldHandleAsMultiPatch(shape) == 0)
			{
				return -2004;
			}
			switch (shape.param_shape.parametricShapeType)
			{
				case SgParametricShapeType.eSgParametricShapeTypeCircle:
				{
					if (partNum != 0 && partNum != 1)
					{
						return -2005;
					}
					rc = Sg_ParametricShapeMeasureInfo(shape, 0, ref pMinMeasure, ref pMaxMeasure);
					break;
				}
				case SgParametricShapeType.eSgParametricShapeTypeEllipse:
				{
					if (partNum != 0 && partNum != 1)
					{
						return -2005;
					}
					rc = Sg_ParametricShapeMeasureInfo(shape, 0, ref pMinMeasure, ref pMaxMeasure);
					break;
				}
				default:
					rc = -2004;
					break;
			}
			return (int)rc;
		}
		/// <summary>
		/// Orders points by x, then by y, returning -1, 0 or 1. For example, (3,9) sorts before
		/// (4,0), and (4,0) before (4,2).
		/// </summary>
		internal static int CmpPt_Short(ref SgSimpleIntPoint a, ref SgSimpleIntPoint b)
		{
			int ret;
			if (a.x != b.x)
			{
				if (a.x >= b.x)
				{
					ret = 1;
				} 
				else
				{
					ret = -1;
				}
			} 
			else if (a.y != b.y)
			{
				if (a.y >= b.y)
				{
					ret = 1;
				} 
				else
				{
					ret = -1;
				}
			} 
			else
			{
				ret = 0;
			}
			return ret;
		}
		/// <summary>
		/// Orders the two points in res relative to pt. A point equal to pt goes first; when
		/// neither equals pt, the pair is swapped if IsPlus2(pt, res[0], res[1]) is negative. The
		/// same rule orders the two hits at the end of CalcLineArcIntersection, measured from
		/// arc.p1.
		/// </summary>
		internal static void MakeOrdered(ref SgSimpleIntPoint pt, SgSimpleIntPoint[] res)
		{
			SgSimpleIntPoint p;
			p = new SgSimpleIntPoint();
			if ((res[1].x == pt.x && res[1].y == pt.y)
				|| ((res[0].x != pt.x || res[0].y != pt.y) && IsPlus2(ref pt, ref res[0], ref res[1]) < 0))
		    {
		        p = res[0];
		        res[0] = res[1];
		        res[1] = p;
		    }
		}
		/// <summary>
		/// Returns 1 only when IsArc returns exactly 1 for the point on both arcs; otherwise
		/// returns 0.
		/// </summary>
		internal static int TestPointParams(ref SgSimpleIntPoint pt, ref POSARC arc1, ref POSARC arc2)
		{
            int retval;
            if (IsArc(ref pt, ref arc1) == 1 && IsArc(ref pt, ref arc2) == 1)
                retval = 1;
            else
                retval = 0;
            return retval;
		}
		/// <summary>
		/// Intersects a segment with an arc's circle and writes up to two hits into result, keeping
		/// only those inside the segment's bounding box that pass IsArc. result must hold at least
		/// two points. Returns the number of hits.
		/// </summary>
		internal static int CalcLineArcIntersection(ref SgSimpleIntLine line, ref POSARC arc, SgSimpleIntPoint[] result)
		{
			double buf;
			double mag, deln, delm;
			double dist, doff, wdt, dist2, some;
			double bx, by;
			int nres;
			SgSimpleIntPoint p;
			p = new SgSimpleIntPoint();
			SgSimpleIntPoint p2;
			p2 = new SgSimpleIntPoint();
			nres = 0;
			// buf is the squared radius, so the distances below are compared squared without
			// square roots.
			buf = arc.radius * arc.radius;
			bx = line.p1.x - arc.center.x;
			// Each offset is pushed one unit further from zero before squaring, so an endpoint
			// within about a unit of the circle counts as outside. If both endpoints are inside,
			// the segment cannot reach the circle and 0 is returned.
			deln = bx < 0 ? (bx - 1) : (bx + 1);
			bx = line.p1.y - arc.center.y;
			delm = bx < 0 ? (bx - 1) : (bx + 1);
			mag = deln * deln + delm * delm;
			if (mag < buf)
			{
				bx = line.p2.x - arc.center.x;
				deln = bx < 0 ? (bx - 1) : (bx + 1);
				bx = line.p2.y - arc.center.y;
				delm = bx < 0 ? (bx - 1) : (bx + 1);
				mag = deln * deln + delm * delm;
				if (mag < buf)
				{
					return 0;
				}
			}
			// Projects the center onto the infinite line. doff is the parameter t of the foot
			// point, by and bx hold the foot's x and y, and dist2 is the squared distance from the
			// center to the foot.
			deln = line.p2.x - line.p1.x;
			delm = line.p2.y - line.p1.y;
			mag = deln * deln + delm * delm;
			doff = ((arc.center.x - line.p1.x) * deln + (arc.center.y - line.p1.y) * delm) / mag;
			by = deln * doff + line.p1.x;
			bx = delm * doff + line.p1.y;
			some = by - arc.center.x;
			dist = bx - arc.center.y;
			dist2 = some * some + dist * dist;
			// A foot farther from the center than the radius means the line misses the circle. A
			// tangent line gives wdt 0 and two equal candidates.
			if (dist2 > buf)
			{
				return 0;
			} 
			if (dist2 < buf)
			{
				// wdt is the half-chord as a fraction of the direction vector, so the foot plus or
				// minus wdt times (deln, delm) gives the two crossings. For segment
				// (10,20)-(30,20), center (20,20) and radius 5: mag 400, doff 0.5, foot (20,20)
				// and wdt 0.25. That gives x 25.5 and 15.5, which become 25 and 15, with y kept at
				// 20.
				wdt = Math.Sqrt((buf - dist2) / mag);
			} 
			else
			{
				wdt = 0;
			}
			doff = wdt;
			deln *= doff;
			delm *= doff;
			// Adding 0.5 and then casting rounds the computed coordinate. A vertical or horizontal
			// segment keeps its exact shared x or y instead.
			if (line.p2.x != line.p1.x)
			{
				p.x = (long)(by + (deln) + 0.5);
			} 
			else
			{
				p.x = (line.p1.x);
			}
			if (line.p2.y != line.p1.y)
			{
				p.y = (long)(bx + (delm) + 0.5);
			} 
			else
			{
				p.y = (line.p1.y);
			}
			if (line.p2.x != line.p1.x)
			{
				p2.x = (long)(by - (deln) + 0.5);
			} 
			else
			{
				p2.x = (line.p1.x);
			}
			if (line.p2.y != line.p1.y)
			{
				p2.y = (long)(bx - (delm) + 0.5);
			} 
			else
			{
				p2.y = (line.p1.y);
			}
			// Candidates outside the segment's bounding box, or not on the arc according to IsArc,
			// are dropped.
			if (p.x >= Math.Min(line.p1.x, line.p2.x) && p.x <= Math.Max(line.p1.x, line.p2.x) && p.y >= Math.Min(line.p1.y, line.p2.y) && p.y <= Math.Max(line.p1.y, line.p2.y))
			{
				if (0 != IsArc(ref p, ref arc))
				{
					result[nres++] = p;
				}
			}
			if (p2.x >= Math.Min(line.p1.x, line.p2.x) && p2.x <= Math.Max(line.p1.x, line.p2.x) && p2.y >= Math.Min(line.p1.y, line.p2.y) && p2.y <= Math.Max(line.p1.y, line.p2.y))
			{
				if (0 != IsArc(ref p2, ref arc))
				{
					result[nres++] = p2;
				}
			}
			// A tangent line or rounding can yield the same point twice; it is then kept once.
			if (nres == 2 && result[0].x == result[1].x && result[0].y == result[1].y)
			{
				nres--;
			}
			if (nres == 2)
			{
			    if ((result[1].x == arc.p1.x && result[1].y == arc.p1.y)
			        || ((result[0].x != arc.p1.x || result[0].y != arc.p1.y) && IsPlus2(ref arc.p1, ref result[0], ref result[1]) < 0))
			    {
			        p = result[0];
			        result[0] = result[1];
			        result[1] = p;
			    }
			}
			return nres;
		}
		/// <summary>
		/// Returns 1 when two segments meet at a single point, 2 when they are collinear with
		/// overlapping boxes, and 0 otherwise. Segments whose bounding boxes do not overlap are
		/// rejected first.
		/// </summary>
		internal static int OverlapLineSegment(ref ZLINE line1, ref ZLINE line2)
		{
			double lamda, mju, delt;
			if (Math.Min(line1.x1, line1.x2) > Math.Max(line2.x1, line2.x2) || Math.Min(line1.y1, line1.y2) > Math.Max(line2.y1, line2.y2) || Math.Min(line2.x1, line2.x2) > Math.Max(line1.x1, line1.x2) || Math.Min(line2.y1, line2.y2) > Math.Max(line1.y1, line1.y2))
			{
				return 0;
			}
			double delx, dely, delu, delv, deluv, deluvu;
			delx = line1.x2 - line1.x1;
			delu = line2.x1 - line2.x2;
			deluv = line2.x1 - line1.x1;
			dely = line1.y2 - line1.y1;
			delv = line2.y1 - line2.y2;
			deluvu = line2.y1 - line1.y1;
			// Applies Cramer's rule to line1.p1 + t(line1.p2 - line1.p1) = line2.p1 + s(line2.p2 -
			// line2.p1). delt is the determinant, mju/delt is t and lamda/delt is s. The test
			// x(delt - x) >= 0 checks 0 <= x/delt <= 1 for either sign of delt without dividing.
			// For (0,0)-(2,2) against (0,2)-(2,0): delt 8, mju 4 and lamda 4, so t and s are 0.5
			// and the result is 1.
			delt = delx * delv - dely * delu;
			mju = deluv * delv - deluvu * delu;
			lamda = delx * deluvu - dely * deluv;
			if (delt != 0)
			{
				if (mju * (delt - mju) >= 0 && lamda * (delt - lamda) >= 0)
				{
					return 1;
				}
				return 0;
			}
			// delt 0 means the lines are parallel; both numerators 0 as well means they coincide.
			if (mju == 0.0 && lamda == 0.0)
			{
				return 2;
			}
			return 0;
		}
		internal static void InitDouble(ref double rd)
		{
			rd = Double.NaN;
		}
		/// <summary>
		/// Mins start at Int64.MaxValue so the first window compared against them replaces them;
		/// maxs start at 0.
		/// </summary>
		internal static void InitEnv(ref SgShapeEnvelope e)
		{
			e.miny = Int64.MaxValue;
			e.minx = Int64.MaxValue;
			e.maxy = 0;
			e.maxx = 0;
		}
		/// <summary>
		/// Creates a shape record and applies coordRef through Shp_SetReferenceSystem. On failure,
		/// rSgShape is set to null and the code is returned.
		/// </summary>
		internal static int Shp_CreateShape(SgCoordRefRecord coordRef, out SgShapeRecord rSgShape)
		{
			rSgShape = new SgShapeRecord();
			int rc = Shp_SetReferenceSystem(coordRef, rSgShape);
			if (0 != rc)
			{
				rSgShape = null;
				return rc;
			}
			return rc;
		}
		internal static void Shp_SetShapeCoordToDouble(SgShapeRecord shape)
		{
		}
		/// <summary>
		/// Copies through GShp_CopyShape only when both records pass Shp_IsValidShape (otherwise
		/// -2001) and the target is not a multipatch (otherwise -2036).
		/// </summary>
		internal static int Shp_CopyShape(SgShapeRecord srcShape, SgShapeRecord tgtShape)
		{
			int rc;
			if (Shp_IsValidShape(srcShape) == 0 || Shp_IsValidShape(tgtShape) == 0)
			{
				return -2001;
			} 
			else if (ShpIsMultiPatch(tgtShape) != 0)
			{
				return -2036;
			} 
			rc = GShp_CopyShape(srcShape, tgtShape);
			return rc;
		}
		/// <summary>
		/// Checks run in order: an invalid shape gives -2001, fewer than 1 point -2003, and a
		/// multipatch -2036. Then ShpAllocateExtent receives the Z and measure flags unchanged.
		/// </summary>
		internal static int Sg_AllocShape(SgShapeRecord shape, int numPoints, int allocZeds, int allocMeasures)
		{
			int rc;
			if (Shp_IsValidShape(shape) == 0)
			{
				return -2001;
			} 
			else if (numPoints < 1)
			{
				return -2003;
			} 
			else if (ShpIsMultiPatch(shape) != 0)
			{
				return -2036;
			}
			rc = ShpAllocateExtent(shape, numPoints, allocZeds, allocMeasures);
			return rc;
		}
		/// <summary>
		/// Writes the entity code of a valid shape into SgShapeType. An invalid shape returns -2001
		/// and leaves SgShapeType unchanged.
		/// </summary>
		internal static int Shp_ShapeType(SgShapeRecord shape, ref int SgShapeType)
		{
			int rc = 0;
			if (Shp_IsValidShape(shape) == 0)
			{
				return -2001;
			} 
			else
			{
				SgShapeType = shape.entity;
			}
			return rc;
		}
		/// <summary>
		/// Both outputs are zeroed first, so an invalid shape returns -2001 with 0 parts and 0
		/// subparts.
		/// </summary>
		internal static int Sg_PartTypes(SgShapeRecord shape, out int rNumParts, out int rNumSubParts)
		{
			int rc = 0;
			rNumParts = rNumSubParts = 0;
			if (Shp_IsValidShape(shape) == 0)
			{
                return -2001;
			} 
            // Parametric shapes use the parametric part count. Shapes with entity bit 8 set go
            // through SgArcPolyGetPartTypes. Any other shape gets SgShapeNumPolys parts, each
            // counted as its own subpart.
            if (Sg_ShouldHandleAsMultiPatch(shape) != 0)
            {
				rc = EsriParametricParametricShapeInfo_GetPartCount(shape, ref rNumParts, ref rNumSubParts);
			} 
			else if ((shape.entity & 8) != 0)
			{
				SgArcPolyGetPartTypes(shape, ref rNumParts, ref rNumSubParts);
			} 
			else
			{
				rNumParts = SgShapeNumPolys(shape);
				rNumSubParts = rNumParts;
			}
			return rc;
		}
	}
}
