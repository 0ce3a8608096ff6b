/*
 * Reads the default connection string from configuration once and caches it in a static field for
 * later calls.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.Data.Service
{
    class DbUtils
    {
        static string m_Conn;

        public static string Conn()
        {
            if (m_Conn == null)
            {
                // A service locator providing an IConfigurationRoot must be set up before the
                // first call.
                m_Conn = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");
            }
            return m_Conn;
        }
    }
}
