using Cybevex.SqlServerDal;

namespace Cybevex.Dal
{
    /// <summary>
    /// Hands out the data provider every controller works through: the SQL Server one.
    /// </summary>
    public static class DataService
    {
        private static readonly DataProvider m_Provider = new SqlDataProvider();

        public static DataProvider Instance()
        {
            return m_Provider;
        }
    }
}
