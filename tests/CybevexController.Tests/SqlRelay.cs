using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Cybevex.Controller.Tests
{
    /// <summary>
    /// A relay in front of the SQL Server stand-in (an empty database) for the tests that need one stored procedure to
    /// give a row: each message goes on to the stand-in and its reply comes back, but a call of the procedure is answered
    /// here with one row of the given columns (a Guid as uniqueidentifier, null as NULL, any other value as nvarchar) and
    /// the return status 0.
    /// </summary>
    public static class SqlRelay
    {
        /// <summary>Starts the relay to the stand-in on this port; the relay's port.</summary>
        public static int Start(int standInPort, string procedure, string[] columns, object[] values)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(() =>
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient().GetStream();
                    new Thread(() => Relay(client, standInPort, procedure, Row(columns, values))) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        private static void Relay(Stream client, int standInPort, string procedure, byte[] row)
        {
            string call = BitConverter.ToString(Encoding.Unicode.GetBytes(procedure));
            using (var server = new TcpClient("127.0.0.1", standInPort).GetStream())
            {
                byte[] message;
                while ((message = ReadMessage(client)) != null)
                {
                    if (message[0] == 0x03 && BitConverter.ToString(message).Contains(call))
                    {
                        message = row;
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

        // The reply (TDS 7.2 and later): the columns' metadata, the row, the end of the rows (one), the return status 0 and
        // the end of the call, in one packet.
        private static byte[] Row(string[] columns, object[] values)
        {
            var data = new MemoryStream();
            var w = new BinaryWriter(data);
            w.Write(new byte[8]);
            w.Write((byte)0x81);
            w.Write((short)columns.Length);
            for (int i = 0; i < columns.Length; i++)
            {
                w.Write(0);
                w.Write((short)0x0001);
                w.Write(values[i] is Guid ? new byte[] { 0x24, 16 } : new byte[] { 0xE7, 0x40, 0x1F, 0x09, 0x04, 0xD0, 0x00, 0x34 });
                w.Write((byte)columns[i].Length);
                w.Write(Encoding.Unicode.GetBytes(columns[i]));
            }
            w.Write((byte)0xD1);
            for (int i = 0; i < columns.Length; i++)
            {
                if (values[i] is Guid guid)
                {
                    w.Write((byte)16);
                    w.Write(guid.ToByteArray());
                    continue;
                }
                byte[] value = values[i] == null ? null : Encoding.Unicode.GetBytes(values[i].ToString());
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
