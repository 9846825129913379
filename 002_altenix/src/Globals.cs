using NLog;

namespace altenix
{
    /// <summary>
    /// the configuration and the logger, set by the main window and read by every class
    /// </summary>
    public static class Globals
    {
        public static CIni config;
        public static Logger logger;
    }
}
