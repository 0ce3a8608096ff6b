using System.Data.SqlClient;
using Cybevex.Dal;
using Cybevex.SqlServerDal;
using Xunit;

namespace Cybevex.SqlServerDal.Tests
{
    public class DataServiceTests
    {
        [Fact]
        public void ProviderCallsReachTheConfiguredServer()
        {
            // Nothing listens on this port, so the call fails at the connection, not before.
            Assert.ThrowsAny<SqlException>(() => DataService.Instance().GetCategories("Data Source=127.0.0.1,1;Connect Timeout=1;Integrated Security=false;User ID=u;Password=p", System.Guid.Empty));
        }
    }
}
