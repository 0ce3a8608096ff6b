/*
 * Reports the executing assembly's file version, or "0.0.0" if reading it throws.
 */
using Cybevex.ApiControllers.Common;
using System.Diagnostics;
using System.Reflection;

namespace Cybevex.ApiControllers.Common
{
    public static class EnvironmentSettings
    {
        public static string Version
        {
            get
            {
                try
                {
                    // A null FileVersion is returned as is; only an exception falls back.
                    return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
                }
                catch {}

                return "0.0.0";
            }
        }
    }
}
