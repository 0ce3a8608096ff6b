using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;

namespace Cybevex.Controller.Tests
{
    public class ProjectImportTests
    {
        [Fact]
        public void NameClashWithoutOverwriteNamesTheExistingProject()
        {
            // The data layer keeps the first connection string it reads, so the import runs in a domain of its own.
            var domain = AppDomain.CreateDomain("Import", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                var runner = (ImportRunner)domain.CreateInstanceAndUnwrap(typeof(ImportRunner).Assembly.FullName, typeof(ImportRunner).FullName);

                var results = runner.Import("leave request", "Leave Request");

                Assert.Equal(ImportFailure.ProjectAlreadyExists, results.FailureType);
                Assert.Equal(new[] { "False", "Leave Request" }, results.FailureMsgParameters);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }
    }

    /// <summary>
    /// Imports through the controllers with the data layer on the SQL Server stand-in, except that the user's project
    /// list is answered with one project of the given name.
    /// </summary>
    public class ImportRunner : MarshalByRefObject
    {
        private class ConnectionKernel : BasicIocKernel
        {
            public int Port;

            public override void Load()
            {
                BindSingleton(typeof(IConfigurationRoot), new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
                {
                    { "ConnectionStrings:DefaultConnection", "Server=127.0.0.1," + Port + ";Database=Cybevex;User Id=sa;Password=x;" }
                }).Build());
            }
        }

        public ImportResults Import(string importedName, string existingName)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int standIn = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            new Thread(() => SqlServer.Program.Main(new[] { standIn.ToString() })) { IsBackground = true }.Start();
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(() =>
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient().GetStream();
                    new Thread(() => Relay(client, standIn, existingName)) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
            Thread.Sleep(300);
            var locator = new BasicIocLocator(new ConnectionKernel { Port = ((IPEndPoint)listener.LocalEndpoint).Port });
            ServiceLocator.SetLocatorProvider(() => locator);

            var settings = new ImportSettings
            {
                UserGuid = Guid.NewGuid(),
                ProjectNames = new List<ImportSettings.ProjectDetail> { new ImportSettings.ProjectDetail { Name = importedName } }
            };
            return ProjectImportHelper.Import(settings, new byte[0], auditLog => { }, "");
        }

        // Hands each message on to the stand-in and its reply back, but answers the project list call itself.
        private static void Relay(Stream client, int standIn, string projectName)
        {
            string projectList = BitConverter.ToString(Encoding.Unicode.GetBytes("spProject_ProjectList"));
            using (var server = new TcpClient("127.0.0.1", standIn).GetStream())
            {
                byte[] message;
                while ((message = ReadMessage(client)) != null)
                {
                    if (message[0] == 0x03 && BitConverter.ToString(message).Contains(projectList))
                    {
                        message = ProjectList(projectName);
                    }
                    else
                    {
                        server.Write(message, 0, message.Length);
                        message = ReadMessage(server);
                    }
                    client.Write(message, 0, message.Length);
                }
            }
        }

        // A message is one or more packets of an 8-byte header and data; status bit 0x01 marks the last.
        private static byte[] ReadMessage(Stream stream)
        {
            var message = new MemoryStream();
            var header = new byte[8];
            do
            {
                if (!ReadFully(stream, header)) return null;
                var data = new byte[((header[2] << 8) | header[3]) - 8];
                ReadFully(stream, data);
                message.Write(header, 0, header.Length);
                message.Write(data, 0, data.Length);
            } while ((header[1] & 0x01) == 0);
            return message.ToArray();
        }

        private static bool ReadFully(Stream stream, byte[] buffer)
        {
            for (int read = 0, n; read < buffer.Length; read += n)
                if ((n = stream.Read(buffer, read, buffer.Length - read)) <= 0) return false;
            return true;
        }

        // The reply to spProject_ProjectList (TDS 7.2 and later): the columns the controller reads, all nullable nvarchar,
        // one row with only the name set, then the return status 0.
        private static byte[] ProjectList(string projectName)
        {
            string[] columns = { "Business_Unit_Guid", "Project_Name", "Template_Id", "Template_Guid", "Template_Type_Id", "Supplier_Guid",
                "Modified_Date", "Username", "Modified_By", "FeatureFlags", "FolderGuid", "Import_Date", "LockedBy", "Template_Version" };
            var data = new MemoryStream();
            var w = new BinaryWriter(data);
            w.Write(new byte[8]);
            w.Write((byte)0x81);
            w.Write((short)columns.Length);
            foreach (string column in columns)
            {
                w.Write(0);
                w.Write((short)0x0001);
                w.Write(new byte[] { 0xE7, 200, 0, 0x09, 0x04, 0xD0, 0x00, 0x34 });
                w.Write((byte)column.Length);
                w.Write(Encoding.Unicode.GetBytes(column));
            }
            w.Write((byte)0xD1);
            foreach (string column in columns)
            {
                byte[] value = column == "Project_Name" ? Encoding.Unicode.GetBytes(projectName) : null;
                w.Write((ushort)(value == null ? 0xFFFF : value.Length));
                if (value != null) w.Write(value);
            }
            w.Write(new byte[] { 0xFF, 0x11, 0, 0, 0 });
            w.Write(1L);
            w.Write((byte)0x79);
            w.Write(0);
            w.Write(new byte[] { 0xFE, 0, 0, 0, 0 });
            w.Write(0L);
            w.Flush();
            byte[] message = data.ToArray();
            new byte[] { 0x04, 0x01, (byte)(message.Length >> 8), (byte)message.Length, 0, 0, 1, 0 }.CopyTo(message, 0);
            return message;
        }
    }
}
