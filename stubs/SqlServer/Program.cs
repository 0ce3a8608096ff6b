// Stands in for Microsoft SQL Server, which cannot be had here. A TDS 7.x endpoint on 127.0.0.1 that
// System.Data.SqlClient can log in to (no encryption, any user and password) and that answers every
// SQL batch and stored procedure call as a database holding no rows would: an empty result set (a plain
// COUNT batch gets its one row, 0), 0 rows affected, return status 0 and NULL output parameters. It
// stores nothing.
// Start: mono SqlServer.exe [port, default 1433] [-v to dump packets]
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServer
{
    public static class Program
    {
        static bool verbose;

        public static void Main(string[] args)
        {
            verbose = args.Contains("-v");
            int port = args.Where(a => a != "-v").Select(int.Parse).DefaultIfEmpty(1433).First();
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                client.NoDelay = true;
                new Thread(() => new Session(client.GetStream()).Run()) { IsBackground = true }.Start();
            }
        }

        public static void Dump(string what, byte type, byte[] data)
        {
            if (verbose) Console.WriteLine(what + " type 0x" + type.ToString("X2") + " (" + data.Length + " bytes): " + BitConverter.ToString(data));
        }
    }

    class Session
    {
        readonly Stream stream;
        int packetSize = 4096;
        uint tdsVersion = 0x74000004;
        bool Tds72 { get { return tdsVersion >= 0x72000000; } }

        public Session(Stream stream) { this.stream = stream; }

        public void Run()
        {
            try
            {
                using (stream)
                {
                    byte type;
                    byte[] message;
                    while ((message = Read(out type)) != null)
                    {
                        Program.Dump("<-", type, message);
                        var reply = new Writer();
                        switch (type)
                        {
                            case 0x12: PreLogin(reply); break;
                            case 0x10: Login(message, reply); break;
                            case 0x03: Rpc(message, reply); break;
                            case 0x06: Done(reply, 0xFD, 0x20); break;           // attention: acknowledge
                            // A transaction request gets a bare DONE here, whereas SQL Server
                            // answers a begin request with an ENVCHANGE that carries the new
                            // transaction descriptor.
                            case 0x0E: Done(reply, 0xFD, 0); break;              // transaction manager request
                            case 0x01 when CountsRows(message):                  // an empty table still counts: one row, 0
                                EmptyResult(reply); reply.Byte(0xD1).Byte(4).Int32(0); Done(reply, 0xFD, 0x10); break;
                            // Any batch text succeeds here, even text that is not valid SQL, where
                            // SQL Server would answer with an ERROR token.
                            default: EmptyResult(reply); Done(reply, 0xFD, 0x10); break; // SQL batch and the rest
                        }
                        Send(reply.ToArray());
                    }
                }
            }
            catch (Exception ex) { if (!(ex is IOException)) Console.Error.WriteLine(ex); }
        }

        // A message is one or more packets of an 8-byte header and data; status bit 0x01 marks the last.
        byte[] Read(out byte type)
        {
            var data = new MemoryStream();
            type = 0;
            byte[] header = new byte[8];
            do
            {
                if (!ReadFully(header)) return null;
                type = header[0];
                byte[] body = new byte[((header[2] << 8) | header[3]) - 8];
                if (!ReadFully(body)) return null;
                data.Write(body, 0, body.Length);
            } while ((header[1] & 0x01) == 0);
            return data.ToArray();
        }

        bool ReadFully(byte[] buffer)
        {
            for (int read = 0, n; read < buffer.Length; read += n)
                if ((n = stream.Read(buffer, read, buffer.Length - read)) <= 0) return false;
            return true;
        }

        void Send(byte[] data)
        {
            Program.Dump("->", 0x04, data);
            int chunk = packetSize - 8, offset = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(chunk, data.Length - offset), length = n + 8;
                bool last = offset + n >= data.Length;
                var packet = new byte[length];
                new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)(length >> 8), (byte)length, 0, 0, id++, 0 }.CopyTo(packet, 0);
                Array.Copy(data, offset, packet, 8, n);
                stream.Write(packet, 0, length);
                offset += n;
            } while (offset < data.Length);
            stream.Flush();
        }

        static void PreLogin(Writer w)
        {
            // Options: VERSION, ENCRYPTION = not supported, INSTOPT, THREADID, MARS = off; offsets from the start.
            byte[][] values = { new byte[] { 12, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
            int offset = values.Length * 5 + 1;
            for (int i = 0; i < values.Length; i++)
            {
                w.Byte(i).BigEndian16(offset).BigEndian16(values[i].Length);
                offset += values[i].Length;
            }
            w.Byte(0xFF);
            foreach (byte[] v in values) w.Bytes(v);
        }

        void Login(byte[] m, Writer w)
        {
            // The client's own TDS version is echoed back in LOGINACK here, where SQL Server
            // answers with the version it supports.
            tdsVersion = BitConverter.ToUInt32(m, 4);
            int requested = BitConverter.ToInt32(m, 8);
            string database = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2);
            // Any database name is accepted as current here, whereas SQL Server refuses the login
            // when the database does not exist or cannot be opened.
            if (database.Length == 0) database = "master";
            int newSize = requested >= 512 && requested <= 32767 ? requested : packetSize;

            var ack = new Writer().Byte(1).BigEndian32(tdsVersion).BVarChar("Microsoft SQL Server").Bytes(new byte[] { 12, 0, 0, 0 });
            w.Byte(0xAD).Int16(ack.Length).Bytes(ack.ToArray());
            EnvChange(w, 1, new Writer().BVarChar(database).BVarChar("master"));
            EnvChange(w, 7, new Writer().Byte(5).Bytes(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }).Byte(0)); // SQL_Latin1_General_CP1_CI_AS
            EnvChange(w, 4, new Writer().BVarChar(newSize.ToString()).BVarChar(packetSize.ToString()));
            Done(w, 0xFD, 0);
            packetSize = newSize;
        }

        static void EnvChange(Writer w, int type, Writer values)
        {
            w.Byte(0xE3).Int16(values.Length + 1).Byte(type).Bytes(values.ToArray());
        }

        void Done(Writer w, int token, int status)
        {
            w.Byte(token).Int16(status).Int16(0);
            if (Tds72) w.Int32(0).Int32(0); else w.Int32(0);
        }

        // A batch whose result is a plain COUNT over its rows (no GROUP BY), as Entity Framework's Count() sends it.
        bool CountsRows(byte[] m)
        {
            int skip = Tds72 ? BitConverter.ToInt32(m, 0) : 0;
            string text = Encoding.Unicode.GetString(m, skip, m.Length - skip).ToUpperInvariant();
            // Whether a batch counts rows is judged by its text alone here: COUNT anywhere, even
            // inside a string literal or a subquery, gets the one-row answer unless GROUP BY
            // appears somewhere in the text.
            return System.Text.RegularExpressions.Regex.IsMatch(text, @"\bCOUNT(_BIG)?\s*\(") && !text.Contains("GROUP BY");
        }

        // One nullable int column without a name, and no rows.
        void EmptyResult(Writer w)
        {
            // Whatever columns the query names, the result here always describes one nameless
            // nullable int column (INTN, length 4), whereas SQL Server describes the query's own
            // columns.
            w.Byte(0x81).Int16(1);
            if (Tds72) w.Int32(0); else w.Int16(0);
            w.Int16(0x0001).Byte(0x26).Byte(4).Byte(0);
        }

        // RPC: ALL_HEADERS, then calls (procedure name or id, option flags, parameters) split by 0x80/0xFF.
        void Rpc(byte[] m, Writer w)
        {
            var r = new Reader(m);
            if (Tds72) r.Skip(BitConverter.ToInt32(m, 0));
            while (r.More)
            {
                int nameLength = r.UInt16();
                if (nameLength == 0xFFFF) r.Skip(2); else r.Skip(nameLength * 2);
                r.Skip(2);
                var output = new Writer();
                for (int ordinal = 0; r.More && m[r.Position] != 0x80 && m[r.Position] != 0xFF; ordinal++)
                {
                    string name = r.Unicode(r.Byte());
                    bool byRef = (r.Byte() & 0x01) != 0;
                    int start = r.Position;
                    byte[] nullValue = r.SkipTypeInfo();
                    byte[] typeInfo = m.Skip(start).Take(r.Position - start).ToArray();
                    if (nullValue == null) { r.Position = m.Length; break; } // a type not read here (e.g. table-valued): stop reading
                    r.SkipValue(typeInfo[0], typeInfo);
                    if (byRef)
                    {
                        output.Byte(0xAC).Int16(ordinal).BVarChar(name).Byte(0x01);
                        if (Tds72) output.Int32(0); else output.Int16(0);
                        output.Int16(0x0001).Bytes(typeInfo).Bytes(nullValue);
                    }
                }
                bool more = r.More;
                if (more) r.Skip(1);
                EmptyResult(w);
                Done(w, 0xFF, 0x11);
                w.Byte(0x79).Int32(0).Bytes(output.ToArray());
                Done(w, 0xFE, more ? 0x01 : 0);
            }
        }
    }

    class Reader
    {
        readonly byte[] m;
        public int Position;
        public Reader(byte[] m) { this.m = m; }
        public bool More { get { return Position < m.Length; } }
        public void Skip(long n) { Position += (int)n; }
        public int Byte() { return m[Position++]; }
        public int UInt16() { Position += 2; return BitConverter.ToUInt16(m, Position - 2); }
        public string Unicode(int chars) { Position += chars * 2; return Encoding.Unicode.GetString(m, Position - chars * 2, chars * 2); }

        // Steps over TYPE_INFO; returns the bytes of a NULL value of that type, or null for a type not read here.
        public byte[] SkipTypeInfo()
        {
            int type = Byte();
            switch (type)
            {
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: // GUID, INTN, BITN, FLTN, MONEYN, DATETIMN
                case 0x25: case 0x27: case 0x2D: case 0x2F:                       // old VARBINARY, VARCHAR, BINARY, CHAR
                    Skip(1); return new byte[1];
                case 0x28: return new byte[1];                                     // DATEN
                case 0x29: case 0x2A: case 0x2B: Skip(1); return new byte[1];     // TIMEN, DATETIME2N, DATETIMEOFFSETN
                case 0x37: case 0x3F: case 0x6A: case 0x6C: Skip(3); return new byte[1]; // DECIMAL(N), NUMERIC(N)
                case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF: // (VAR)BINARY, (VAR)CHAR, N(VAR)CHAR
                    bool max = UInt16() == 0xFFFF;
                    if (type == 0xA7 || type == 0xAF || type == 0xE7 || type == 0xEF) Skip(5);
                    return max ? Plp : new byte[] { 0xFF, 0xFF };
                case 0x22: case 0x23: case 0x63: case 0x62:                         // IMAGE, TEXT, NTEXT, SQL_VARIANT
                    Skip(4);
                    if (type == 0x23 || type == 0x63) Skip(5);
                    return type == 0x62 ? new byte[4] : new byte[] { 0xFF, 0xFF, 0xFF, 0xFF };
                case 0xF1:                                                          // XML
                    if (Byte() != 0) { Skip(Byte() * 2); Skip(Byte() * 2); Skip(UInt16() * 2); }
                    return Plp;
                default: return null;
            }
        }

        static readonly byte[] Plp = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };

        public void SkipValue(int type, byte[] typeInfo)
        {
            if (type == 0xF1 || (typeInfo.Length > 2 && (type == 0xA5 || type == 0xA7 || type == 0xAD || type == 0xAF || type == 0xE7 || type == 0xEF)
                && typeInfo[1] == 0xFF && typeInfo[2] == 0xFF))
            {
                if (BitConverter.ToUInt64(m, Position) == ulong.MaxValue) { Skip(8); return; }
                Skip(8);
                for (uint chunk; (chunk = BitConverter.ToUInt32(m, Position)) != 0; ) Skip(4 + chunk);
                Skip(4);
            }
            else if (type == 0xA5 || type == 0xA7 || type == 0xAD || type == 0xAF || type == 0xE7 || type == 0xEF)
            {
                int length = UInt16();
                if (length != 0xFFFF) Skip(length);
            }
            else if (type == 0x22 || type == 0x23 || type == 0x63 || type == 0x62)
            {
                int length = BitConverter.ToInt32(m, Position);
                Skip(4);
                if (length > 0) Skip(length);
            }
            else Skip(Byte());
        }
    }

    class Writer
    {
        readonly MemoryStream data = new MemoryStream();
        public int Length { get { return (int)data.Length; } }
        public byte[] ToArray() { return data.ToArray(); }
        public Writer Byte(int b) { data.WriteByte((byte)b); return this; }
        public Writer Bytes(byte[] b) { data.Write(b, 0, b.Length); return this; }
        public Writer Int16(int v) { return Byte(v).Byte(v >> 8); }
        public Writer Int32(int v) { return Int16(v).Int16(v >> 16); }
        public Writer BigEndian16(int v) { return Byte(v >> 8).Byte(v); }
        public Writer BigEndian32(uint v) { return BigEndian16((int)(v >> 16)).BigEndian16((int)v); }
        public Writer BVarChar(string s) { return Byte(s.Length).Bytes(Encoding.Unicode.GetBytes(s)); }
    }
}
