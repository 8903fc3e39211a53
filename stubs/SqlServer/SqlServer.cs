// Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server on 127.0.0.1 (no
// encryption, SQL log-in accepted as given) that answers stored-procedure calls (RPC requests).
// Each procedure is a table: a call returns the rows whose columns named like its input
// parameters (without "@") hold the parameters' values (columns no parameter names are not
// filtered on), and fills each output parameter from the column of its name in the first row.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServer.StandIn
{
    public class SqlServer : IDisposable
    {
        private readonly TcpListener listener;
        private readonly Dictionary<string, DataTable> procedures = new Dictionary<string, DataTable>(StringComparer.OrdinalIgnoreCase);
        private volatile bool stopped;

        public SqlServer()
        {
            listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public string ConnectionString
        {
            get { return "Data Source=127.0.0.1," + ((IPEndPoint)listener.LocalEndpoint).Port + ";Initial Catalog=StandIn;User ID=standin;Password=standin;Pooling=false;Encrypt=false"; }
        }

        /// <summary>Makes the procedure (with or without its "dbo." prefix) answer from rows.</summary>
        public void AddProcedure(string name, DataTable rows)
        {
            lock (procedures) procedures[Unqualified(name)] = rows;
        }

        private static string Unqualified(string name)
        {
            return name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) ? name.Substring(4) : name;
        }

        private void Accept()
        {
            while (!stopped)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                try
                {
                    byte type;
                    byte[] message;
                    while ((message = ReadMessage(stream, out type)) != null)
                    {
                        if (type == 0x12) Send(stream, PreLoginReply());
                        else if (type == 0x10) Send(stream, LoginReply());
                        else if (type == 0x03)
                        {
                            byte[] reply;
                            try { reply = Answer(message); }
                            catch (Exception e) { reply = ErrorReply(e.Message, 0xFE); }
                            Send(stream, reply);
                        }
                        else Send(stream, ErrorReply("Only stored-procedure calls are served.", 0x00FD));
                    }
                }
                catch (Exception) { }
            }
        }

        private static byte[] ReadMessage(Stream stream, out byte type)
        {
            MemoryStream message = new MemoryStream();
            type = 0;
            byte[] header = new byte[8];
            do
            {
                if (!ReadFully(stream, header, 8)) return null;
                type = header[0];
                byte[] body = new byte[((header[2] << 8) | header[3]) - 8];
                if (!ReadFully(stream, body, body.Length)) return null;
                message.Write(body, 0, body.Length);
            } while ((header[1] & 0x01) == 0);
            return message.ToArray();
        }

        private static bool ReadFully(Stream stream, byte[] buffer, int count)
        {
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(buffer, read, count - read);
                if (n <= 0) return false;
                read += n;
            }
            return true;
        }

        private static void Send(Stream stream, byte[] payload)
        {
            const int max = 4096 - 8;
            for (int offset = 0, packet = 1; offset < payload.Length || offset == 0; offset += max, packet++)
            {
                int length = Math.Min(max, payload.Length - offset);
                bool last = offset + length >= payload.Length;
                byte[] header = { 0x04, (byte)(last ? 0x01 : 0x00), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0, (byte)packet, 0 };
                stream.Write(header, 0, 8);
                stream.Write(payload, offset, length);
                if (last) break;
            }
            stream.Flush();
        }

        private static byte[] PreLoginReply()
        {
            // VERSION (6 bytes), ENCRYPTION = not supported, INSTOPT, MARS off.
            byte[] options = { 0x00, 0, 21, 0, 6, 0x01, 0, 27, 0, 1, 0x02, 0, 28, 0, 1, 0x04, 0, 29, 0, 1, 0xFF };
            byte[] data = { 16, 0, 0x10, 0x00, 0, 0, 0x02, 0x00, 0x00 };
            return options.Concat(data).ToArray();
        }

        private static byte[] LoginReply()
        {
            MemoryStream tokens = new MemoryStream();
            BinaryWriter w = new BinaryWriter(tokens, Encoding.Unicode);
            // ENVCHANGE database, then default collation (Latin1_General, code page 1252).
            EnvChange(w, 1, BVarChar("StandIn"), BVarChar(""));
            EnvChange(w, 7, new byte[] { 5, 0x09, 0x04, 0xD0, 0x00, 0x34 }, new byte[] { 0 });
            // LOGINACK: SQL interface, TDS 7.4, program name, version 16.0.
            byte[] name = BVarChar("SqlServer.StandIn");
            w.Write((byte)0xAD);
            w.Write((ushort)(1 + 4 + name.Length + 4));
            w.Write((byte)1);
            w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            w.Write(name);
            w.Write(new byte[] { 16, 0, 0, 0 });
            Done(w, 0xFD, 0, 0);
            return tokens.ToArray();
        }

        private static void EnvChange(BinaryWriter w, byte type, byte[] newValue, byte[] oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(1 + newValue.Length + oldValue.Length));
            w.Write(type);
            w.Write(newValue);
            w.Write(oldValue);
        }

        private static byte[] BVarChar(string text)
        {
            return new[] { (byte)text.Length }.Concat(Encoding.Unicode.GetBytes(text)).ToArray();
        }

        private static void Done(BinaryWriter w, byte token, ushort status, long rows)
        {
            w.Write(token);
            w.Write(status);
            w.Write((ushort)0xE0);
            w.Write(rows);
        }

        private static byte[] ErrorReply(string message, byte doneToken)
        {
            MemoryStream tokens = new MemoryStream();
            BinaryWriter w = new BinaryWriter(tokens, Encoding.Unicode);
            byte[] server = BVarChar("StandIn");
            byte[] text = Encoding.Unicode.GetBytes(message);
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + text.Length + server.Length + 1 + 4));
            w.Write(50000);
            w.Write((byte)1);
            w.Write((byte)16);
            w.Write((ushort)message.Length);
            w.Write(text);
            w.Write(server);
            w.Write((byte)0);
            w.Write(1);
            Done(w, doneToken, 0x0002, 0);
            return tokens.ToArray();
        }

        private byte[] Answer(byte[] message)
        {
            BinaryReader r = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
            r.BaseStream.Position = r.ReadUInt32();
            ushort nameLength = r.ReadUInt16();
            if (nameLength == 0xFFFF) return ErrorReply("Only stored-procedure calls are served.", 0xFE);
            string name = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2));
            r.ReadUInt16();
            Dictionary<string, object> parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            List<KeyValuePair<string, byte[]>> outputs = new List<KeyValuePair<string, byte[]>>();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string parameter = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                bool output = (r.ReadByte() & 0x01) != 0;
                long start = r.BaseStream.Position;
                object value = ReadValue(r);
                if (!output)
                {
                    parameters[parameter.TrimStart('@')] = value;
                    continue;
                }
                // Output parameters are filled from the first row; their TYPE_INFO is kept to write the value back.
                byte[] raw = new byte[r.BaseStream.Position - start];
                Array.Copy(message, (int)start, raw, 0, raw.Length);
                outputs.Add(new KeyValuePair<string, byte[]>(parameter, raw.Take(TypeInfoLength(raw)).ToArray()));
            }

            DataTable table;
            lock (procedures)
            {
                if (!procedures.TryGetValue(Unqualified(name), out table))
                    return ErrorReply("Could not find stored procedure '" + name + "'.", 0xFE);
                table = table.Copy();
            }
            List<DataRow> rows = table.Rows.Cast<DataRow>().Where(row => parameters.All(p =>
                !table.Columns.Contains(p.Key) || Equals(Convert.ToString(row[p.Key]), Convert.ToString(p.Value)))).ToList();

            MemoryStream tokens = new MemoryStream();
            BinaryWriter w = new BinaryWriter(tokens, Encoding.Unicode);
            w.Write((byte)0x81);
            w.Write((ushort)table.Columns.Count);
            foreach (DataColumn column in table.Columns)
            {
                w.Write(0);
                w.Write((ushort)0x0001);
                Type type = column.DataType;
                if (type == typeof(string)) { w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); }
                else if (type == typeof(bool)) { w.Write((byte)0x68); w.Write((byte)1); }
                else if (type == typeof(double)) { w.Write((byte)0x6D); w.Write((byte)8); }
                else { w.Write((byte)0x26); w.Write((byte)IntegerSize(type)); }
                w.Write(BVarChar(column.ColumnName));
            }
            foreach (DataRow row in rows)
            {
                w.Write((byte)0xD1);
                foreach (DataColumn column in table.Columns)
                {
                    object value = row[column];
                    Type type = column.DataType;
                    if (type == typeof(string))
                    {
                        if (value == DBNull.Value) { w.Write((ushort)0xFFFF); continue; }
                        byte[] text = Encoding.Unicode.GetBytes((string)value);
                        w.Write((ushort)text.Length);
                        w.Write(text);
                    }
                    else if (value == DBNull.Value) w.Write((byte)0);
                    else if (type == typeof(bool)) { w.Write((byte)1); w.Write((bool)value); }
                    else if (type == typeof(double)) { w.Write((byte)8); w.Write((double)value); }
                    else
                    {
                        int size = IntegerSize(type);
                        w.Write((byte)size);
                        w.Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, size);
                    }
                }
            }
            w.Write((byte)0x79);
            w.Write(0);
            for (int i = 0; i < outputs.Count; i++)
            {
                string column = outputs[i].Key.TrimStart('@');
                object value = rows.Count > 0 && table.Columns.Contains(column) ? rows[0][column] : DBNull.Value;
                byte[] typeInfo = outputs[i].Value;
                w.Write((byte)0xAC);
                w.Write((ushort)i);
                w.Write(BVarChar(outputs[i].Key));
                w.Write((byte)0x01);
                w.Write(0);
                w.Write((ushort)0x0001);
                w.Write(typeInfo);
                WriteValue(w, typeInfo, value);
            }
            Done(w, 0xFE, 0x0010, rows.Count);
            return tokens.ToArray();
        }

        private static int IntegerSize(Type type)
        {
            if (type == typeof(byte)) return 1;
            if (type == typeof(short)) return 2;
            if (type == typeof(int)) return 4;
            if (type == typeof(long)) return 8;
            throw new NotSupportedException("Column type " + type + " is not served.");
        }

        private static int TypeInfoLength(byte[] typeInfo)
        {
            return typeInfo[0] == 0xA7 || typeInfo[0] == 0xE7 ? 8 : 2;
        }

        /// <summary>Writes value in the form the TYPE_INFO of an output parameter gives.</summary>
        private static void WriteValue(BinaryWriter w, byte[] typeInfo, object value)
        {
            byte type = typeInfo[0];
            if (type == 0xA7 || type == 0xE7)
            {
                bool plp = typeInfo[1] == 0xFF && typeInfo[2] == 0xFF;
                if (value == DBNull.Value)
                {
                    if (plp) w.Write(ulong.MaxValue); else w.Write((ushort)0xFFFF);
                    return;
                }
                byte[] text = (type == 0xE7 ? Encoding.Unicode : Encoding.GetEncoding(1252)).GetBytes(Convert.ToString(value));
                if (plp) { w.Write((ulong)text.Length); w.Write((uint)text.Length); w.Write(text); w.Write(0u); }
                else { w.Write((ushort)text.Length); w.Write(text); }
                return;
            }
            int length = typeInfo[1];
            if (value == DBNull.Value) { w.Write((byte)0); return; }
            w.Write((byte)length);
            if (type == 0x68) w.Write(Convert.ToBoolean(value));
            else if (type == 0x6D && length == 8) w.Write(Convert.ToDouble(value));
            else if (type == 0x6D) w.Write(Convert.ToSingle(value));
            else w.Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, length);
        }

        /// <summary>Reads a parameter's TYPE_INFO and value (integer, bit, float and character types).</summary>
        private static object ReadValue(BinaryReader r)
        {
            byte type = r.ReadByte();
            switch (type)
            {
                case 0x26: // INTN
                case 0x68: // BITN
                case 0x6D: // FLTN
                    {
                        r.ReadByte();
                        int length = r.ReadByte();
                        if (length == 0) return DBNull.Value;
                        byte[] data = r.ReadBytes(length);
                        if (type == 0x68) return data[0] != 0;
                        if (type == 0x6D) return length == 8 ? BitConverter.ToDouble(data, 0) : BitConverter.ToSingle(data, 0);
                        byte[] wide = new byte[8];
                        Array.Copy(data, wide, length);
                        if ((data[length - 1] & 0x80) != 0) for (int i = length; i < 8; i++) wide[i] = 0xFF;
                        return BitConverter.ToInt64(wide, 0);
                    }
                case 0xA7: // BIGVARCHAR
                case 0xE7: // NVARCHAR
                    {
                        Encoding encoding = type == 0xE7 ? Encoding.Unicode : Encoding.GetEncoding(1252);
                        ushort max = r.ReadUInt16();
                        r.ReadBytes(5);
                        if (max != 0xFFFF)
                        {
                            ushort length = r.ReadUInt16();
                            return length == 0xFFFF ? (object)DBNull.Value : encoding.GetString(r.ReadBytes(length));
                        }
                        ulong total = r.ReadUInt64();
                        if (total == ulong.MaxValue) return DBNull.Value;
                        MemoryStream text = new MemoryStream();
                        for (uint chunk = r.ReadUInt32(); chunk != 0; chunk = r.ReadUInt32()) text.Write(r.ReadBytes((int)chunk), 0, (int)chunk);
                        return encoding.GetString(text.ToArray());
                    }
                default:
                    throw new NotSupportedException("Parameter type 0x" + type.ToString("X2") + " is not served.");
            }
        }

        public void Dispose()
        {
            stopped = true;
            listener.Stop();
        }
    }
}
