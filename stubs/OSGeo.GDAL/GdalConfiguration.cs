// Stand-in for the GdalConfiguration helper that ships with GDAL's C# bindings: registers the drivers of
// Debian's libgdal (libgdal32). That library finds its own data files (/usr/share/gdal) and PROJ's
// database, and reads GDAL_DATA from the environment itself, so no data path needs setting here.
using OSGeo.OGR;

namespace OSGeo.GDAL
{
    public static class GdalConfiguration
    {
        private static bool _configured;

        public static void ConfigureGdal()
        {
            if (_configured) return;
            Native.QuietErrors();
            Gdal.AllRegister();
            _configured = true;
        }

        public static void ConfigureOgr()
        {
            ConfigureGdal();
            Ogr.RegisterAll();
        }
    }
}
