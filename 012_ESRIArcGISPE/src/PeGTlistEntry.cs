/*
 * Holds a step count plus, for up to two geographic transformations, a direction, a code and the
 * object. Only code in the same assembly can set these fields; public callers read them through
 * getters.
 */
namespace ESRI.ArcGIS.PE
{
  public class PeGTlistEntry
  {
    internal int m_steps;
    internal int m_dir1;
    internal int m_dir2;
    internal int m_code1;
    internal int m_code2;
    internal PeGeogtran m_geogtran1;
    internal PeGeogtran m_geogtran2;

    /// <summary>
    /// A new entry starts with zero steps, directions of -1, codes of 0 and no transformations.
    /// </summary>
    internal PeGTlistEntry()
    {
      m_steps = 0;
      m_dir1 = -1;
      m_dir2 = -1;
      m_code1 = 0;
      m_code2 = 0;
      m_geogtran1 = null;
      m_geogtran2 = null;
    }

    public int getSteps()
    {
      return m_steps;
    }

    public int getDir1()
    {
      return m_dir1;
    }

    public int getDir2()
    {
      return m_dir2;
    }

    public int getCode1()
    {
      return m_code1;
    }

    public int getCode2()
    {
      return m_code2;
    }

    public PeGeogtran getGeogtran1()
    {
      return m_geogtran1;
    }

    public PeGeogtran getGeogtran2()
    {
      return m_geogtran2;
    }
  }
}
