/*
 * Builds a flat view, at most two steps per path, of the geographic transformation paths between
 * two coordinate systems. getGTlist asks PeGTlistExtended for the full entries, then copies each
 * entry's first one or two transformations, directions and factory codes into a PeGTlistEntry. A
 * list obtained this way is released by passing it to delGTlist, which calls Delete on each
 * transformation it holds.
 */
using System.Collections.Generic;

namespace ESRI.ArcGIS.PE
{
    public class PeGTlist
    {
        //--------------------------------------------------------------------------------//
        /// <summary>
        /// Get a list of geographic transformations from a source to a destination geographic coordinate system.
        /// </summary>
        public static PeGTlistEntry[] getGTlist(PeCoordsys cs1, PeCoordsys cs2, int steps, PeInteger numEntries)
        //--------------------------------------------------------------------------------//
        {
            // Zero and null fill the extended call's extra parameters, and steps and numEntries
            // are passed through unchanged. A null result is handed straight back.
            PeGTlistExtendedEntry[] extendedEntries = PeGTlistExtended.getGTlist(cs1, cs2, steps, 0, null, numEntries);
            if (extendedEntries == null) 
                return null;

            // transforms extended to "normal"

            PeGTlistEntry[] entries = new PeGTlistEntry[extendedEntries.Length];
            for (int i = 0; i < entries.Length; i++)
            {
                PeGTlistEntry entry = new PeGTlistEntry();
                entries[i] = entry;

                entry.m_steps = extendedEntries[i].m_steps;

                // Index 0 is read for every entry whatever its step count, so each extended entry
                // must hold at least one step; the code comes from PeFactory.getCode.
                entry.m_geogtran1 = extendedEntries[i].m_entries[0].m_geogtran;
                entry.m_dir1 = extendedEntries[i].m_entries[0].m_direction;
                entry.m_code1 = PeFactory.getCode(entry.m_geogtran1);

                // Only a step count of exactly 1 leaves the second slot empty (null, 0, 0). Any
                // other count reads index 1, and steps past the second are not copied.
                if (extendedEntries[i].m_steps == 1)
                {
                    entry.m_geogtran2 = null;
                    entry.m_dir2 = 0;
                    entry.m_code2 = 0;
                }
                else
                {
                    entry.m_geogtran2 = extendedEntries[i].m_entries[1].m_geogtran;
                    entry.m_dir2 = extendedEntries[i].m_entries[1].m_direction;
                    entry.m_code2 = PeFactory.getCode(entry.m_geogtran2);
                }
            }

            return entries;
        }



        //--------------------------------------------------------------------------------//
        /// <summary>
        /// Free Geographic Transformation List`entry
        /// </summary>
        public static void delGTlist(PeGTlistEntry[] list)
        //--------------------------------------------------------------------------------//
        {
            // We dont have reference to extendedEntries, this is why every entry PeGTlistEntry 
            // structure instance is copied from extenedEntry must be destroyed now. 
            if (list != null)
            {
                // The two slots are deleted and cleared independently, so a one-step entry only
                // has its first transformation deleted. Nulling each field makes a repeat call
                // skip it.
                for (int i = 0; i < list.Length; i++)
                {
                    if (list[i].m_geogtran1 != null)
                    {
                        list[i].m_geogtran1.Delete();
                        list[i].m_geogtran1 = null;
                    }
                    if (list[i].m_geogtran2 != null)
                    {
                        list[i].m_geogtran2.Delete();
                        list[i].m_geogtran2 = null;
                    }
                }
            }

            list = null;
        }
    }
}
