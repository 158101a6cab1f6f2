// Stands in for Microsoft SQL Server: a TDS 7.4 server on 127.0.0.1 that serves what
// System.Data.SqlClient sends (pre-login without encryption, LOGIN7 with a SQL login, SQL batches,
// sp_executesql calls, transaction manager requests), one SQLite file per database in a folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServer
{
    static class Program
    {
        // mono SqlServer.exe PORT FOLDER
        static void Main(string[] args)
        {
            Server.Folder = Path.GetFullPath(args[1]);
            Directory.CreateDirectory(Server.Folder);
            // A new master is an empty file with no system tables, whereas SQL Server's master
            // holds the server's catalog.
            if (Server.FileOf("master") == null) File.Create(Path.Combine(Server.Folder, "master.mdf")).Close();
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            Console.WriteLine("Listening on 127.0.0.1," + args[0]);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => new Tds(client).Run()) { IsBackground = true }.Start();
            }
        }
    }

    // One client connection: reads the client's messages and answers with token streams.
    class Tds
    {
        const byte Reply = 4;
        readonly TcpClient client;
        readonly Stream stream;
        readonly Session session = new Session();
        int packetSize = 4096;
        MemoryStream output = new MemoryStream();

        internal Tds(TcpClient client)
        {
            this.client = client;
            stream = client.GetStream();
        }

        internal void Run()
        {
            try
            {
                byte type, status;
                byte[] message;
                while ((message = Read(out type, out status)) != null)
                {
                    // Every request from every connection runs under this one server-wide lock, so
                    // no two sessions ever overlap; SQL Server runs the requests of different
                    // connections at the same time.
                    lock (Server.Lock)
                    {
                        // Either reset bit rolls back an open transaction here; in SQL Server the
                        // 0x10 bit (reset the connection but keep the transaction) leaves the
                        // transaction as it is.
                        if ((status & 0x18) != 0) session.Reset();
                        switch (type)
                        {
                            case 0x12: PreLogin(); break;
                            case 0x10: if (!Login(new Reader(message))) { Flush(); return; } break;
                            case 0x01: Batch(new Reader(message)); break;
                            case 0x03: Rpc(new Reader(message)); break;
                            case 0x0E: TransactionRequest(new Reader(message)); break;
                            case 0x06: Done(0xFD, 0x20, 0, 0); break;
                            default: throw new NotSupportedException("TDS message type " + type);
                        }
                    }
                    Flush();
                }
            }
            catch (IOException) { }
            catch (Exception e) { Console.Error.WriteLine(e); }
            finally
            {
                lock (Server.Lock) session.Close();
                client.Close();
            }
        }

        // A message spans packets until the one whose status has the end-of-message bit.
        byte[] Read(out byte type, out byte status)
        {
            var message = new MemoryStream();
            type = status = 0;
            bool first = true;
            while (true)
            {
                var header = new byte[8];
                if (!ReadFully(header, first)) return null;
                if (first) { type = header[0]; status = header[1]; first = false; }
                var body = new byte[(header[2] << 8 | header[3]) - 8];
                ReadFully(body, false);
                message.Write(body, 0, body.Length);
                if ((header[1] & 1) != 0) return message.ToArray();
            }
        }

        bool ReadFully(byte[] buffer, bool endAllowed)
        {
            for (int at = 0, n; at < buffer.Length; at += n)
                if ((n = stream.Read(buffer, at, buffer.Length - at)) == 0)
                {
                    if (endAllowed && at == 0) return false;
                    throw new IOException("The client closed the connection.");
                }
            return true;
        }

        void Flush()
        {
            var data = output.ToArray();
            output = new MemoryStream();
            int at = 0, id = 1;
            do
            {
                int length = Math.Min(packetSize - 8, data.Length - at);
                bool last = at + length == data.Length;
                stream.Write(new byte[] { Reply, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 51, (byte)id++, 0 }, 0, 8);
                stream.Write(data, at, length);
                at += length;
            } while (at < data.Length);
            stream.Flush();
        }

        void PreLogin()
        {
            // VERSION 14.0, ENCRYPTION not supported, INSTOPT, THREADID, MARS off.
            byte[][] options = { new byte[] { 14, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
            int at = options.Length * 5 + 1;
            for (int i = 0; i < options.Length; i++)
            {
                output.Write(new byte[] { (byte)i, (byte)(at >> 8), (byte)at, 0, (byte)options[i].Length }, 0, 5);
                at += options[i].Length;
            }
            output.WriteByte(0xFF);
            foreach (var option in options) output.Write(option, 0, option.Length);
        }

        bool Login(Reader login)
        {
            packetSize = (int)BitConverter.ToUInt32(login.Data, 8);
            // Only the database field of LOGIN7 is read, so the user name and password are never
            // checked and any SQL login gets in; SQL Server rejects a wrong one with error 18456.
            string database = login.OffsetText(68);
            try { session.Login(database == "" ? "master" : database); }
            catch (Exception e)
            {
                Error(18456, "Cannot open database \"" + database + "\" requested by the login. The login failed. " + e.Message);
                Done(0xFD, 2, 0, 0);
                return false;
            }
            EnvChange(1, Text8(session.Database), Text8("master"));
            EnvChange(7, new byte[] { 5, 0x09, 0x04, 0xD0, 0x00, 0x34 }, new byte[] { 0 });
            EnvChange(4, Text8(packetSize.ToString()), Text8("4096"));
            var ack = new MemoryStream();
            ack.WriteByte(1);
            ack.Write(new byte[] { 0x74, 0, 0, 4 }, 0, 4);
            Write(ack, Text8("Microsoft SQL Server"));
            ack.Write(new byte[] { 14, 0, 0, 0 }, 0, 4);
            Token(0xAD, ack.ToArray());
            Done(0xFD, 0, 0, 0);
            return true;
        }

        void Batch(Reader batch)
        {
            batch.SkipHeaders();
            Run(Encoding.Unicode.GetString(batch.Data, batch.At, batch.Data.Length - batch.At), new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), 0xFD);
        }

        // sp_executesql: the statement, the declarations, then the values by name.
        void Rpc(Reader rpc)
        {
            rpc.SkipHeaders();
            int nameLength = rpc.UShort();
            bool executeSql = nameLength == 0xFFFF ? rpc.UShort() == 10 : string.Equals(rpc.Chars(nameLength), "sp_executesql", StringComparison.OrdinalIgnoreCase);
            rpc.UShort();
            var values = new List<KeyValuePair<string, object>>();
            while (rpc.At < rpc.Data.Length && rpc.Data[rpc.At] < 0x80)
            {
                string name = rpc.Chars(rpc.Byte());
                rpc.Byte();
                values.Add(new KeyValuePair<string, object>(name, rpc.Value()));
            }
            // Only sp_executesql runs here; any other procedure, which SQL Server would execute,
            // gets error 2812.
            if (!executeSql)
            {
                Error(2812, "Could not find stored procedure.");
                Done(0xFE, 2, 0, 0);
                return;
            }
            var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // The declarations in values[1] are skipped, so the values are neither checked nor
            // converted against the declared types, unlike in SQL Server.
            for (int i = 2; i < values.Count; i++) parameters[values[i].Key] = values[i].Value;
            if (Run((string)values[0].Value, parameters, 0xFF))
            {
                output.WriteByte(0x79);
                Write(output, BitConverter.GetBytes(0));
                Done(0xFE, 0, 0, 0);
            }
        }

        // Runs the statement and writes its result set or row count; an error ends the request.
        bool Run(string sql, Dictionary<string, object> parameters, byte done)
        {
            try
            {
                var result = session.Execute(sql, parameters);
                if (result.NewDatabase != null) EnvChange(1, Text8(result.NewDatabase), Text8(result.OldDatabase));
                if (result.Columns != null) Rows(result);
                Done(done, (ushort)(result.Command != 0 ? 0x10 : 0), result.Command, result.Count);
                return true;
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e.Message + " in: " + sql);
                Error(e is SqlError ? ((SqlError)e).Number : 50000, e.Message);
                Done(done == 0xFF ? (byte)0xFE : done, 2, 0, 0);
                return false;
            }
        }

        // Requests 5 (begin), 7 (commit) and 8 (rollback); the descriptor names the transaction.
        void TransactionRequest(Reader request)
        {
            request.SkipHeaders();
            int kind = request.UShort();
            // The same fixed descriptor serves every transaction on every connection, and the
            // isolation level and name in a begin request are never read; SQL Server hands out a
            // distinct descriptor for each transaction and applies the requested isolation level.
            var descriptor = new byte[] { 8, 1, 0, 0, 0, 0, 0, 0, 0 };
            try
            {
                if (kind == 5)
                {
                    session.Begin();
                    EnvChange(8, descriptor, new byte[] { 0 });
                }
                else if (kind == 7 || kind == 8)
                {
                    session.End(kind == 8);
                    EnvChange((byte)(kind + 2), new byte[] { 0 }, descriptor);
                }
                else throw new SqlError(50000, "Transaction request " + kind + " is not supported.");
                Done(0xFD, 0, 0, 0);
            }
            catch (Exception e)
            {
                Error(e is SqlError ? ((SqlError)e).Number : 50000, e.Message);
                Done(0xFD, 2, 0, 0);
            }
        }

        // COLMETADATA and ROW tokens: integers, bits, floats, datetimes, nvarchar(max), varbinary(max).
        void Rows(Result result)
        {
            var meta = new MemoryStream();
            Write(meta, BitConverter.GetBytes((ushort)result.Columns.Count));
            foreach (var column in result.Columns)
            {
                meta.Write(new byte[] { 0, 0, 0, 0, 9, 0, column.Type }, 0, 7);
                if (column.Type == 0xE7) meta.Write(new byte[] { 0xFF, 0xFF, 0x09, 0x04, 0xD0, 0x00, 0x34 }, 0, 7);
                else if (column.Type == 0xA5) meta.Write(new byte[] { 0xFF, 0xFF }, 0, 2);
                else meta.WriteByte(column.Length);
                Write(meta, Text8(column.Name));
            }
            output.WriteByte(0x81);
            Write(output, meta.ToArray());
            foreach (var row in result.Rows)
            {
                output.WriteByte(0xD1);
                for (int i = 0; i < row.Length; i++) Column.Write(output, result.Columns[i], row[i]);
            }
        }

        void Error(int number, string message)
        {
            var error = new MemoryStream();
            Write(error, BitConverter.GetBytes(number));
            // Every error goes out with state 1 and severity 16, whatever its number; SQL Server
            // sends the severity and state that belong to each error.
            error.Write(new byte[] { 1, 16 }, 0, 2);
            Write(error, BitConverter.GetBytes((ushort)message.Length));
            Write(error, Encoding.Unicode.GetBytes(message));
            Write(error, Text8("SqlServer"));
            Write(error, Text8(""));
            Write(error, BitConverter.GetBytes(1));
            Token(0xAA, error.ToArray());
        }

        void Done(byte token, ushort status, ushort command, long count)
        {
            output.WriteByte(token);
            Write(output, BitConverter.GetBytes(status));
            Write(output, BitConverter.GetBytes(command));
            Write(output, BitConverter.GetBytes(count));
        }

        void EnvChange(byte type, byte[] newValue, byte[] oldValue)
        {
            var change = new MemoryStream();
            change.WriteByte(type);
            Write(change, newValue);
            Write(change, oldValue);
            Token(0xE3, change.ToArray());
        }

        // A token with a two-byte length.
        void Token(byte token, byte[] data)
        {
            output.WriteByte(token);
            Write(output, BitConverter.GetBytes((ushort)data.Length));
            Write(output, data);
        }

        static byte[] Text8(string text)
        {
            var bytes = Encoding.Unicode.GetBytes(text);
            var result = new byte[bytes.Length + 1];
            result[0] = (byte)text.Length;
            bytes.CopyTo(result, 1);
            return result;
        }

        internal static void Write(Stream to, byte[] data) { to.Write(data, 0, data.Length); }
    }

    // Reads the client's messages: LOGIN7 fields, ALL_HEADERS, and RPC parameter values.
    class Reader
    {
        internal readonly byte[] Data;
        internal int At;

        internal Reader(byte[] data) { Data = data; }

        internal int Byte() { return Data[At++]; }
        internal int UShort() { At += 2; return BitConverter.ToUInt16(Data, At - 2); }
        internal int Int() { At += 4; return BitConverter.ToInt32(Data, At - 4); }
        internal byte[] Bytes(int count) { var bytes = new byte[count]; Array.Copy(Data, At, bytes, 0, count); At += count; return bytes; }
        internal string Chars(int count) { At += count * 2; return Encoding.Unicode.GetString(Data, At - count * 2, count * 2); }

        internal string OffsetText(int field)
        {
            return Encoding.Unicode.GetString(Data, BitConverter.ToUInt16(Data, field), BitConverter.ToUInt16(Data, field + 2) * 2);
        }

        internal void SkipHeaders() { At = BitConverter.ToInt32(Data, 0); }

        // TYPE_INFO then the value, for the types SqlClient sends for this code's parameters.
        internal object Value()
        {
            int type = Byte();
            switch (type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6F:
                    Byte();
                    return Fixed(type, Byte());
                case 0x6A: case 0x6C:
                    Byte(); Byte();
                    int scale = Byte(), length = Byte();
                    if (length == 0) return DBNull.Value;
                    bool positive = Byte() == 1;
                    var magnitude = Bytes(length - 1);
                    decimal value = 0;
                    for (int i = magnitude.Length - 1; i >= 0; i--) value = value * 256 + magnitude[i];
                    for (int i = 0; i < scale; i++) value /= 10;
                    return (double)(positive ? value : -value);
                case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                    int max = UShort();
                    if (type > 0xAD) At += 5;
                    byte[] bytes;
                    if (max == 0xFFFF) bytes = Plp();
                    else { int n = UShort(); bytes = n == 0xFFFF ? null : Bytes(n); }
                    return Typed(type, bytes);
                case 0x22: case 0x23: case 0x63:
                    Int();
                    if (type != 0x22) At += 5;
                    int size = Int();
                    return Typed(type, size == -1 ? null : Bytes(size));
                default:
                    throw new SqlError(8016, "Parameter type 0x" + type.ToString("X2") + " is not supported.");
            }
        }

        byte[] Plp()
        {
            if (BitConverter.ToInt64(Data, At) == -1) { At += 8; return null; }
            At += 8;
            var bytes = new MemoryStream();
            for (int n; (n = Int()) != 0;) Tds.Write(bytes, Bytes(n));
            return bytes.ToArray();
        }

        static object Typed(int type, byte[] bytes)
        {
            if (bytes == null) return DBNull.Value;
            if (type == 0xE7 || type == 0xEF || type == 0x63) return Encoding.Unicode.GetString(bytes);
            if (type == 0xA7 || type == 0xAF || type == 0x23) return Encoding.GetEncoding(28591).GetString(bytes);
            return bytes;
        }

        object Fixed(int type, int length)
        {
            if (length == 0) return DBNull.Value;
            At += length;
            if (type == 0x68) return Data[At - 1] != 0;
            if (type == 0x6D) return length == 8 ? BitConverter.ToDouble(Data, At - 8) : BitConverter.ToSingle(Data, At - 4);
            if (type == 0x6F)
                return length == 8 ? Column.Epoch.AddDays(BitConverter.ToInt32(Data, At - 8)).AddMilliseconds(BitConverter.ToUInt32(Data, At - 4) * 10 / 3.0)
                                   : Column.Epoch.AddDays(BitConverter.ToUInt16(Data, At - 4)).AddMinutes(BitConverter.ToUInt16(Data, At - 2));
            long value = 0;
            for (int i = 1; i <= length; i++) value = value << 8 | Data[At - i];
            return length == 2 ? (short)value : length == 4 ? (int)value : length == 1 ? (byte)value : (object)value;
        }
    }

    class SqlError : Exception
    {
        internal readonly int Number;
        internal SqlError(int number, string message) : base(message) { Number = number; }
    }
}
