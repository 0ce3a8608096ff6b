/*
 * Runs the data service's lookups against SQL Server connection strings. One points at a port with
 * no listener, to show that calls really connect. The other points at an in-process server on a
 * free port, to show that id lookups with no match give Guid.Empty.
 */
using System;
using System.Data.SqlClient;
using System.Net;
using System.Net.Sockets;
using System.Threading;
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

        [Fact]
        public void IdLookupsWithNoMatchingRowGiveTheEmptyGuid()
        {
            // The SQL Server stand-in answers as an empty database, so no row matches the id.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            new Thread(() => SqlServer.Program.Main(new[] { port.ToString() })) { IsBackground = true }.Start();
            // Gives the server thread time to start listening before the first connection is made.
            Thread.Sleep(300);
            string conn = "Data Source=127.0.0.1," + port + ";Initial Catalog=Cybevex;User ID=sa;Password=x";

            Assert.Equal(Guid.Empty, DataService.Instance().UserIdToGuid(conn, 5));
            Assert.Equal(Guid.Empty, DataService.Instance().UserGroupIdToGuid(conn, 5));
            Assert.Equal(Guid.Empty, DataService.Instance().GroupIdToGuid(conn, 5));
            Assert.Equal(Guid.Empty, DataService.Instance().ProjectGroupIdToGuid(conn, 5));
        }
    }
}
