/*
 * Orders intersection records first by the index of the line they were found on, then by squared
 * distance from that line's start point, so records on one line sort in order along it.
 */
namespace SolriRo.areaclip;

using System.Collections.Generic;

internal class clipSorter : IComparer<INTERSECTPOINT>
{
    public virtual int Compare(INTERSECTPOINT a, INTERSECTPOINT b)
    {
        int result;
        if (a.ifrompt != b.ifrompt)
        {
            result = (a.ifrompt > b.ifrompt) ? 1 : -1;
        }
        else if ((a.ip.x == b.ip.x) && (a.ip.y == b.ip.y))
        {
            result = 0;
        }
        else
        {
            double dy;
            double dx = a.ip.x - a.frompt.x;
            dy = a.ip.y - a.frompt.y;
            // Squared lengths keep the order of true lengths, so no square root is taken; a point
            // at (3,4) from start (0,0) scores 25.
            double distanceA = (dx * dx) + (dy * dy);
            dx = b.ip.x - b.frompt.x;
            dy = b.ip.y - b.frompt.y;
            double distanceB = (dx * dx) + (dy * dy);
            if (distanceA != distanceB)
            {
                result = (distanceA > distanceB) ? 1 : -1;
            }
            else
            {
                result = 0;
            }
        }
        return result;
    }
}
