/*
 * Static helpers for geometry code: they classify an envelope against one side of a clip box,
 * shift a value by whole periods toward an interval, test whether an angle lies on the shorter arc
 * between two others, and turn integer result codes into exceptions. The methods share no state
 * and need no call order.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using aldeVio;

internal class Module {
    /// <summary>
    /// The attribute keeps this static field at one fixed memory address.
    /// </summary>
    [FixedAddressValueType]
    internal static int fixedAddressValue;

    /// <summary>
    /// Sides 0 and 2 test x, and sides 1 and 3 test y. The result is 0 when the range lies wholly
    /// below clipValue (sides 0 and 1) or wholly above it (sides 2 and 3), 1 when it lies wholly on
    /// the other side, and -1 when it crosses. Example for side 0 with clipValue 5: [2,5] gives 0,
    /// [5,8] gives 1 and [3,7] gives -1.
    /// </summary>
    internal static int ClassifyEnvelopeAgainstClipSide(Envelope2D segEnv, int side, double clipValue) {
        switch (side) {
            case 0:
                if (segEnv.xmin < clipValue && segEnv.xmax <= clipValue)
                    return 0;
                else if (segEnv.xmin >= clipValue)
                    return 1;
                else
                    return -1;
            case 1:
                if (segEnv.ymin < clipValue && segEnv.ymax <= clipValue)
                    return 0;
                else if (segEnv.ymin >= clipValue)
                    return 1;
                else
                    return -1;
            case 2:
                if (segEnv.xmin >= clipValue && segEnv.xmax > clipValue)
                    return 0;
                else if (segEnv.xmax <= clipValue)
                    return 1;
                else
                    return -1;
            case 3:
                if (segEnv.ymin >= clipValue && segEnv.ymax > clipValue)
                    return 0;
                else if (segEnv.ymax <= clipValue)
                    return 1;
                else
                    return -1;
        }
        // Reached only when side is outside 0 to 3.
        System.Diagnostics.Debug.Assert(false);
        return 0;
    }

    internal static double ShiftToNearestPeriod(double x, double x1, double x2, Envelope1D srInterval) {
        int le = 0, ge = 0;
        double vMin, vMax, vShift;
        double dX = 0.0;
        Envelope1D v = default(Envelope1D);
        v.vmin = x1;
        v.vmax = x2;
        v.Normalize();
        dX = srInterval.vmax - srInterval.vmin;
        // Rounds x down to the period that starts at x1. Example: x=370, x1=0, dX=360 gives
        // 370-floor(370/360)*360=10. The loop below then walks upward one period at a time toward
        // the midpoint.
        vMin = x - System.Math.Floor((x - x1) / dX) * dX;
        // The value is moved toward the midpoint of the normalized x1..x2 range.
        vMax = (v.vmax + v.vmin) * 0.5;
        vShift = vMin + dX;
        // Shifts happen only upward. Example with dX=360 and a midpoint of 360: vMin=10 is farther
        // away than 370, so vMin becomes 370. The next candidate, 730, is farther still, so the
        // loop stops.
        if (System.Math.Abs(vMin - vMax) > System.Math.Abs(vShift - vMax)) {
            do {
                vMin = vShift;
                vShift = vMin + dX;
            } while (System.Math.Abs(vMin - vMax) > System.Math.Abs(vShift - vMax));
        }
        // le and ge feed only the assertion. The result must lie in [x1,x2], or within 1e-12 times
        // the summed end magnitudes plus 1e-14 of either end.
        if (vMin >= v.vmin && vMin <= v.vmax)
            le = 1;
        else
            le = 0;
        if (le == 0 && !(System.Math.Abs(v.vmin - vMin) < (System.Math.Abs(v.vmax) + System.Math.Abs(v.vmin)) * 1e-12 + 1e-14) && !(System.Math.Abs(v.vmax - vMin) < (System.Math.Abs(v.vmax) + System.Math.Abs(v.vmin)) * 1e-12 + 1e-14))
            ge = 0;
        else
            ge = 1;
        System.Diagnostics.Debug.Assert(ge != 0);
        return vMin;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsAngleOnShorterArc(double x1, double x2, double x) {
        double arcDist, distDegs;
        double a1 = AngleUtils.ConvertToDegrees(x1);
        double a2 = AngleUtils.ConvertToDegrees(x2);
        distDegs = AngleUtils.ShorterArcDistance(a1, a2);
        arcDist = AngleUtils.ShorterArcDistance(a1, AngleUtils.ConvertToDegrees(x));
        // An angle equal to x1 counts as on the arc.
        if (arcDist == 0)
            return true;
        else {
            // True when x's signed distance from x1 has the same sign as x1-to-x2 and is no larger
            // in magnitude. The | operator evaluates both operands.
            if ((distDegs > 0 && arcDist > 0 && arcDist <= distDegs)
                | (distDegs < 0 && arcDist < 0 && arcDist >= distDegs))
                return true;
            else
                return false;
        }
    }

    internal static void ThrowGeometryError(int res) {
        System.Diagnostics.Debug.Assert(res != 0);
        // Only -2018 maps to OutOfMemoryException. Every other code becomes a GeometryException
        // that carries the code.
        if (res == -2018)
            throw new System.OutOfMemoryException();
        if (GeometryException.m_assertOnException)
            System.Diagnostics.Debug.Assert(false);
        throw new GeometryException(GeometryException.Reason.sg_error, res);
    }

    internal static void EsriError(int code) {
        if (GeometryException.m_assertOnException)
            System.Diagnostics.Debug.Assert(false);
        throw new GeometryException(GeometryException.Reason.sg_error, code);
    }

    internal static int GetOne() {
        return 1;
    }

    internal static ESRI.ArcGIS.PE.PeHorizon GetHorizonAt(ESRI.ArcGIS.PE.PeHorizon[] a, int i) {
        return a[i];
    }
}
