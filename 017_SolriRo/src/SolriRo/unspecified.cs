/*
 * Groups a shell comparer, a four-slot ushort holder and a per-thread point buffer. PePointsBuffer
 * copies x and y pairs into the static s_Points array; callers work on that array, and GetSgPoints
 * copies the rows back. Each thread keeps one 10000-row array for reuse and gets a fresh array
 * only for larger counts, so two buffers alive at once on one thread share the same rows.
 */
namespace SolriRo;

using SolriRo.clean;
using System;
using System.Collections.Generic;
using SolriRo.areaclip;
using System.Runtime.InteropServices;

/// <summary>
/// Sorts shells by ascending absolute area; areas of equal size tie whatever their sign.
/// </summary>
internal class bufArabscomp : IComparer<SE_SHELL>
{
    public virtual int Compare(SE_SHELL a, SE_SHELL b)
    {
        int result;
        double absB;
        double absA = Math.Abs(a.area);
        absB = Math.Abs(b.area);
        if (absA > absB)
        {
            result = 1;
        }
        else
        {
            result = (absA < absB) ? -1 : 0;
        }
        return result;
    }
}

internal struct FourUShorts
{
    public ushort m_0;
    public ushort m_1;
    public ushort m_2;
    public ushort m_3;

    /// <summary>
    /// Indexes outside 0 to 3 read as 0, and writes to them do nothing.
    /// </summary>
    public ushort this[int index]
    {
        get
        {
            ushort value = default;
            switch (index)
            {
            case 0:
                value = this.m_0;
                break;
            case 1:
                value = this.m_1;
                break;
            case 2:
                value = this.m_2;
                break;
            case 3:
                value = this.m_3;
                break;
            }
            return value;
        }

        set
        {
            switch (index)
            {
            case 0:
                this.m_0 = value;
                break;
            case 1:
                this.m_1 = value;
                break;
            case 2:
                this.m_2 = value;
                break;
            case 3:
                this.m_3 = value;
                break;
            }
        }
    }
}

internal class PePointsBuffer : IDisposable
{
    [ThreadStatic]
    private static double[,] s_Points0;
    [ThreadStatic]
    private static bool s_bActive;
    private const int s_cPoints0 = 10000;
    private int m_cPoints;
    [ThreadStatic]
    public static double[,] s_Points;

    public PePointsBuffer(int cPoints)
    {
        this._PePointsBuffer(cPoints);
    }

    public PePointsBuffer(SgSimpleShapePoint[] aSgPoints)
    {
        this._PePointsBuffer(aSgPoints.Length);
        for (int index = 0; index < this.m_cPoints; index++)
        {
            PePointsBuffer.s_Points[index, 0] = aSgPoints[index].x;
            PePointsBuffer.s_Points[index, 1] = aSgPoints[index].y;
        }
    }

    /// <summary>
    /// Sizes the buffer: 500 points reuse the thread's 10000-row array, whose rows past 500 keep
    /// earlier contents, while 12000 points get a new 12000-row array.
    /// </summary>
    public void _PePointsBuffer(int cPoints)
    {
        this.m_cPoints = cPoints;
        if (s_Points0 == null)
        {
            s_Points0 = new double[0x2710, 2];
            s_bActive = false;
        }
        s_bActive = true;
        if (this.m_cPoints > 0x2710)
        {
            s_Points = new double[this.m_cPoints, 2];
        }
        else
        {
            s_Points = s_Points0;
        }
    }

    /// <summary>
    /// Copies the first m_cPoints rows back; aSgPoints must hold at least that many entries.
    /// </summary>
    public void GetSgPoints(SgSimpleShapePoint[] aSgPoints)
    {
        for (int index = 0; index < this.m_cPoints; index++)
        {
            aSgPoints[index].x = PePointsBuffer.s_Points[index, 0];
            aSgPoints[index].y = PePointsBuffer.s_Points[index, 1];
        }
    }

    private void ReleaseBuffer()
    {
        s_bActive = false;
    }

    /// <summary>
    /// Only the active flag is cleared; the reused array is kept for the thread's next buffer.
    /// </summary>
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
        if (disposing)
        {
            this.ReleaseBuffer();
        }
    }

    public void Dispose()
    {
        this.Dispose(true);
        GC.SuppressFinalize(this);
    }
}
