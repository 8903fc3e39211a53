// Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server on 127.0.0.1 (no
// encryption, SQL log-in accepted as given) that answers stored-procedure calls (RPC requests).
// Each procedure is given one table per result set (AddProcedure(name, table1, table2, ...)): a
// call returns, from each table in turn, the rows whose columns named like its input parameters
// (without "@") hold the parameters' values (columns no parameter names are not filtered on), and
// fills each output parameter from the column of its name in the first table's first such row.
// Parameters of the integer, bit, float, decimal/numeric, money, date/time, uniqueidentifier,
// char/varchar/text (and their n- forms), binary/varbinary/image and xml types are read; columns
// are served by their .NET type (string as nvarchar(max), byte[] as varbinary(max), DateTime as
// datetime, decimal as decimal(38, its largest scale), Guid, bool, integers, float, double).
// It stores nothing: LastCall gives a procedure's last input parameters, for the caller to hand
// back in a table as the stored data.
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
        private readonly Dictionary<string, DataTable[]> procedures = new Dictionary<string, DataTable[]>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, Dictionary<string, object>> lastCalls = new Dictionary<string, Dictionary<string, object>>(StringComparer.OrdinalIgnoreCase);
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

        /// <summary>Makes the procedure (with or without its "dbo." prefix) answer with one result set per table.</summary>
        public void AddProcedure(string name, params DataTable[] resultSets)
        {
            lock (procedures) procedures[Unqualified(name)] = resultSets;
        }

        /// <summary>The input parameters (names without "@") of the procedure's last call, as a database would have stored them; null before any call.</summary>
        public IDictionary<string, object> LastCall(string name)
        {
            Dictionary<string, object> parameters;
            lock (procedures) return lastCalls.TryGetValue(Unqualified(name), out parameters) ? parameters : null;
        }

        private static string Unqualified(string name)
        {
            // Only a leading "dbo." is removed, so names such as "[dbo].[name]" or names in other
            // schemas are not found. SQL Server resolves these.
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
                        // SQL batches, attention signals and transaction-manager requests all fall
                        // to the error reply below. SQL Server runs batches, answers an attention
                        // with a DONE token and begins or ends transactions on request.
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

        /// <summary>
        /// Any log-in is answered with this acknowledgement, with no check of user name or
        /// password, unlike SQL Server.
        /// </summary>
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
            // Every error here has number 50000, state 1 and class 16. SQL Server gives each error
            // its own number, such as 2812 for a stored procedure it cannot find.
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
            // Calls by procedure ID are refused here. SqlClient makes these for sp_executesql when
            // it runs parameterized text commands, and SQL Server runs them.
            if (nameLength == 0xFFFF) return ErrorReply("Only stored-procedure calls are served.", 0xFE);
            string name = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2));
            r.ReadUInt16();
            Dictionary<string, object> parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            List<KeyValuePair<string, byte[]>> outputs = new List<KeyValuePair<string, byte[]>>();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string parameter = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                bool output = (r.ReadByte() & 0x01) != 0;
                // Output parameters are filled from the first row; their TYPE_INFO is kept to write the value back.
                byte[] typeInfo = ReadTypeInfo(r, message);
                object value = ReadValue(r, typeInfo);
                if (output) outputs.Add(new KeyValuePair<string, byte[]>(parameter, typeInfo));
                else parameters[parameter.TrimStart('@')] = value;
            }

            DataTable[] tables;
            lock (procedures)
            {
                lastCalls[Unqualified(name)] = parameters;
                if (!procedures.TryGetValue(Unqualified(name), out tables))
                    return ErrorReply("Could not find stored procedure '" + name + "'.", 0xFE);
                tables = tables.Select(t => t.Copy()).ToArray();
            }

            MemoryStream tokens = new MemoryStream();
            BinaryWriter w = new BinaryWriter(tokens, Encoding.Unicode);
            List<DataRow> first = null;
            foreach (DataTable table in tables)
            {
                List<DataRow> rows = table.Rows.Cast<DataRow>().Where(row => parameters.All(p =>
                    !table.Columns.Contains(p.Key) || Equals(Convert.ToString(row[p.Key]), Convert.ToString(p.Value)))).ToList();
                if (first == null) first = rows;
                byte[][] columnTypes = table.Columns.Cast<DataColumn>().Select(ColumnTypeInfo).ToArray();
                w.Write((byte)0x81);
                w.Write((ushort)table.Columns.Count);
                for (int i = 0; i < columnTypes.Length; i++)
                {
                    w.Write(0);
                    w.Write((ushort)0x0001);
                    w.Write(columnTypes[i]);
                    w.Write(BVarChar(table.Columns[i].ColumnName));
                }
                foreach (DataRow row in rows)
                {
                    w.Write((byte)0xD1);
                    for (int i = 0; i < columnTypes.Length; i++) WriteValue(w, columnTypes[i], row[i]);
                }
                // DONEINPROC (more, count) after each result set, as for each SELECT of a procedure.
                w.Write((byte)0xFF);
                w.Write((ushort)0x0011);
                w.Write((ushort)0xC1);
                w.Write((long)rows.Count);
            }
            w.Write((byte)0x79);
            // The return status is always 0 here. SQL Server returns the value that the
            // procedure's RETURN statement gives.
            w.Write(0);
            for (int i = 0; i < outputs.Count; i++)
            {
                string column = outputs[i].Key.TrimStart('@');
                object value = first != null && first.Count > 0 && tables[0].Columns.Contains(column) ? first[0][column] : DBNull.Value;
                w.Write((byte)0xAC);
                w.Write((ushort)i);
                w.Write(BVarChar(outputs[i].Key));
                w.Write((byte)0x01);
                w.Write(0);
                w.Write((ushort)0x0001);
                w.Write(outputs[i].Value);
                WriteValue(w, outputs[i].Value, value);
            }
            Done(w, 0xFE, 0x0010, first == null ? 0 : first.Count);
            return tokens.ToArray();
        }

        private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        /// <summary>The TYPE_INFO a column of the table is served as.</summary>
        private static byte[] ColumnTypeInfo(DataColumn column)
        {
            Type type = column.DataType;
            if (type == typeof(string)) return new byte[] { 0xE7, 0xFF, 0xFF }.Concat(Collation).ToArray();   // nvarchar(max)
            if (type == typeof(byte[])) return new byte[] { 0xA5, 0xFF, 0xFF };                               // varbinary(max)
            if (type == typeof(bool)) return new byte[] { 0x68, 1 };
            if (type == typeof(double)) return new byte[] { 0x6D, 8 };
            if (type == typeof(float)) return new byte[] { 0x6D, 4 };
            if (type == typeof(DateTime)) return new byte[] { 0x6F, 8 };                                      // datetime
            if (type == typeof(Guid)) return new byte[] { 0x24, 16 };
            if (type == typeof(decimal))                                                                      // decimal(38, largest scale of its values)
                return new byte[] { 0x6A, 17, 38, (byte)column.Table.Rows.Cast<DataRow>().Where(row => row[column] != DBNull.Value)
                    .Select(row => (decimal.GetBits((decimal)row[column])[3] >> 16) & 0xFF).DefaultIfEmpty(0).Max() };
            if (type == typeof(byte)) return new byte[] { 0x26, 1 };
            if (type == typeof(short)) return new byte[] { 0x26, 2 };
            if (type == typeof(int)) return new byte[] { 0x26, 4 };
            if (type == typeof(long)) return new byte[] { 0x26, 8 };
            throw new NotSupportedException("Column type " + type + " is not served.");
        }

        /// <summary>Reads a parameter's TYPE_INFO (MS-TDS 2.2.5.6) and returns its bytes.</summary>
        private static byte[] ReadTypeInfo(BinaryReader r, byte[] message)
        {
            long start = r.BaseStream.Position;
            byte type = r.ReadByte();
            switch (type)
            {
                case 0x28: break;                                                   // DATEN
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F:   // GUID, INTN, BITN, FLTN, MONEYN, DATETIMN: length
                case 0x29: case 0x2A: case 0x2B: r.ReadByte(); break;               // TIMEN, DATETIME2N, DATETIMEOFFSETN: scale
                case 0x6A: case 0x6C: r.ReadBytes(3); break;                        // DECIMALN, NUMERICN: length, precision, scale
                case 0xA5: case 0xAD: r.ReadBytes(2); break;                        // BIGVARBINARY, BIGBINARY: maximum length
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: r.ReadBytes(7); break;  // BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR: and collation
                case 0x22: r.ReadBytes(4); break;                                   // IMAGE: LONGLEN maximum length
                case 0x23: case 0x63: r.ReadBytes(9); break;                        // TEXT, NTEXT: and collation
                case 0xF1: if (r.ReadByte() != 0) throw new NotSupportedException("XML schemas are not served."); break;
                // Other parameter types, such as table-valued, sql_variant and user-defined ones,
                // are refused here, though SQL Server accepts them.
                default: throw new NotSupportedException("Parameter type 0x" + type.ToString("X2") + " is not served.");
            }
            byte[] typeInfo = new byte[r.BaseStream.Position - start];
            Array.Copy(message, (int)start, typeInfo, 0, typeInfo.Length);
            return typeInfo;
        }

        private static bool IsBinary(byte type) { return type == 0xA5 || type == 0xAD || type == 0x22; }

        /// <summary>Binary, character and xml types, whose values have a two-byte length, or are partly length-prefixed (PLP) when their maximum is "max" (0xFFFF) or for xml.</summary>
        private static bool IsShortOrPlpLength(byte type) { return type == 0xA5 || type == 0xAD || type == 0xA7 || type == 0xAF || type == 0xE7 || type == 0xEF || type == 0xF1; }

        private static bool IsPlp(byte[] typeInfo) { return typeInfo[0] == 0xF1 || (typeInfo[1] == 0xFF && typeInfo[2] == 0xFF); }

        private static Encoding TextEncoding(byte type)
        {
            return type == 0xE7 || type == 0xEF || type == 0x63 || type == 0xF1 ? Encoding.Unicode : Encoding.GetEncoding(1252);
        }

        private static readonly DateTime Day1900 = new DateTime(1900, 1, 1), Day1 = new DateTime(1, 1, 1);

        /// <summary>Reads a value in the form its TYPE_INFO gives.</summary>
        private static object ReadValue(BinaryReader r, byte[] typeInfo)
        {
            byte type = typeInfo[0];
            byte[] data;
            if (IsShortOrPlpLength(type))
            {
                if (IsPlp(typeInfo))
                {
                    ulong total = r.ReadUInt64();
                    if (total == ulong.MaxValue) return DBNull.Value;
                    MemoryStream all = new MemoryStream();
                    for (uint chunk = r.ReadUInt32(); chunk != 0; chunk = r.ReadUInt32()) all.Write(r.ReadBytes((int)chunk), 0, (int)chunk);
                    data = all.ToArray();
                }
                else
                {
                    ushort length = r.ReadUInt16();
                    if (length == 0xFFFF) return DBNull.Value;
                    data = r.ReadBytes(length);
                }
            }
            else if (type == 0x22 || type == 0x23 || type == 0x63)
            {
                int length = r.ReadInt32();
                if (length == -1) return DBNull.Value;
                data = r.ReadBytes(length);
            }
            else
            {
                int length = r.ReadByte();
                if (length == 0) return DBNull.Value;
                data = r.ReadBytes(length);
            }
            if (IsBinary(type)) return data;
            switch (type)
            {
                case 0x24: return new Guid(data);
                case 0x68: return data[0] != 0;
                case 0x6D: return data.Length == 8 ? BitConverter.ToDouble(data, 0) : BitConverter.ToSingle(data, 0);
                case 0x26:
                    {
                        byte[] wide = new byte[8];
                        Array.Copy(data, wide, data.Length);
                        if ((data[data.Length - 1] & 0x80) != 0) for (int i = data.Length; i < 8; i++) wide[i] = 0xFF;
                        return BitConverter.ToInt64(wide, 0);
                    }
                case 0x6A:
                case 0x6C: // sign (1 = positive), then the value times 10^scale, little-endian
                    {
                        byte[] mantissa = new byte[16];
                        Array.Copy(data, 1, mantissa, 0, data.Length - 1);
                        // Values that need more than 96 bits are refused here, though SQL Server's
                        // decimal(38) uses up to 128 bits.
                        if (BitConverter.ToInt32(mantissa, 12) != 0) throw new NotSupportedException("Decimal values over 96 bits are not served.");
                        return new decimal(BitConverter.ToInt32(mantissa, 0), BitConverter.ToInt32(mantissa, 4), BitConverter.ToInt32(mantissa, 8), data[0] == 0, typeInfo[3]);
                    }
                case 0x6E: // money: the value times 10^4, high 4 bytes first; smallmoney: 4 bytes
                    return (data.Length == 8 ? ((long)BitConverter.ToInt32(data, 0) << 32) | BitConverter.ToUInt32(data, 4) : BitConverter.ToInt32(data, 0)) / 10000m;
                case 0x6F: // datetime: days since 1900 and 1/300 seconds; smalldatetime: days and minutes
                    return data.Length == 8
                        ? Day1900.AddDays(BitConverter.ToInt32(data, 0)).AddTicks(BitConverter.ToUInt32(data, 4) * 100000L / 3)
                        : Day1900.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2));
                case 0x28: return Day1.AddDays(Unsigned(data, 0, 3));
                case 0x29: return new TimeSpan(Unsigned(data, 0, data.Length) * Pow10(7 - typeInfo[1]));
                case 0x2A: // time in 10^-scale seconds, then days since 0001-01-01
                    return Day1.AddDays(Unsigned(data, data.Length - 3, 3)).AddTicks(Unsigned(data, 0, data.Length - 3) * Pow10(7 - typeInfo[1]));
                case 0x2B: // as DATETIME2 (UTC), then the offset in minutes
                    {
                        int time = data.Length - 5;
                        DateTime utc = Day1.AddDays(Unsigned(data, time, 3)).AddTicks(Unsigned(data, 0, time) * Pow10(7 - typeInfo[1]));
                        TimeSpan offset = TimeSpan.FromMinutes(BitConverter.ToInt16(data, time + 3));
                        return new DateTimeOffset(utc.Add(offset), offset);
                    }
                default: return TextEncoding(type).GetString(data).TrimStart('\uFEFF');   // xml comes with a byte-order mark
            }
        }

        private static long Unsigned(byte[] data, int offset, int count)
        {
            long value = 0;
            for (int i = count - 1; i >= 0; i--) value = (value << 8) | data[offset + i];
            return value;
        }

        private static long Pow10(int power)
        {
            long value = 1;
            for (int i = 0; i < power; i++) value *= 10;
            return value;
        }

        /// <summary>Writes value in the form a TYPE_INFO gives (of a column or of an output parameter).</summary>
        private static void WriteValue(BinaryWriter w, byte[] typeInfo, object value)
        {
            byte type = typeInfo[0];
            if (IsShortOrPlpLength(type))
            {
                bool plp = IsPlp(typeInfo);
                if (value == DBNull.Value)
                {
                    if (plp) w.Write(ulong.MaxValue); else w.Write((ushort)0xFFFF);
                    return;
                }
                byte[] data = IsBinary(type) ? (byte[])value : TextEncoding(type).GetBytes(Convert.ToString(value));
                if (!plp) { w.Write((ushort)data.Length); w.Write(data); return; }
                w.Write((ulong)data.Length);
                if (data.Length > 0) { w.Write((uint)data.Length); w.Write(data); }
                w.Write(0u);
                return;
            }
            if (value == DBNull.Value) { w.Write((byte)0); return; }
            switch (type)
            {
                case 0x24: w.Write((byte)16); w.Write(((Guid)value).ToByteArray()); break;
                case 0x68: w.Write((byte)1); w.Write(Convert.ToBoolean(value)); break;
                case 0x6D:
                    w.Write(typeInfo[1]);
                    if (typeInfo[1] == 8) w.Write(Convert.ToDouble(value)); else w.Write(Convert.ToSingle(value));
                    break;
                case 0x26: w.Write(typeInfo[1]); w.Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, typeInfo[1]); break;
                case 0x6A:
                case 0x6C:
                    {
                        decimal number = Convert.ToDecimal(value);
                        int[] bits = decimal.GetBits(decimal.Truncate(Math.Abs(number) * Pow10(typeInfo[3])));
                        w.Write((byte)17);
                        w.Write((byte)(number < 0 ? 0 : 1));
                        w.Write(bits[0]); w.Write(bits[1]); w.Write(bits[2]); w.Write(0);
                        break;
                    }
                case 0x6E:
                    {
                        long money = (long)decimal.Round(Convert.ToDecimal(value) * 10000m);
                        w.Write(typeInfo[1]);
                        if (typeInfo[1] == 8) { w.Write((int)(money >> 32)); w.Write((uint)money); } else w.Write((int)money);
                        break;
                    }
                case 0x6F:
                    {
                        DateTime time = Convert.ToDateTime(value);
                        w.Write(typeInfo[1]);
                        if (typeInfo[1] == 8) { w.Write((time.Date - Day1900).Days); w.Write((uint)(time.TimeOfDay.Ticks * 3 / 100000)); }
                        else { w.Write((ushort)(time.Date - Day1900).Days); w.Write((ushort)time.TimeOfDay.TotalMinutes); }
                        break;
                    }
                case 0x28: w.Write((byte)3); WriteUnsigned(w, (Convert.ToDateTime(value).Date - Day1).Days, 3); break;
                case 0x2A:
                    {
                        DateTime time = Convert.ToDateTime(value);
                        int timeLength = typeInfo[1] <= 2 ? 3 : typeInfo[1] <= 4 ? 4 : 5;
                        w.Write((byte)(timeLength + 3));
                        WriteUnsigned(w, time.TimeOfDay.Ticks / Pow10(7 - typeInfo[1]), timeLength);
                        WriteUnsigned(w, (time.Date - Day1).Days, 3);
                        break;
                    }
                // time, datetimeoffset, text and image output parameters are refused here, though
                // time and datetimeoffset are read as inputs. SQL Server returns all of these.
                default: throw new NotSupportedException("Output type 0x" + type.ToString("X2") + " is not served.");
            }
        }

        private static void WriteUnsigned(BinaryWriter w, long value, int count)
        {
            for (int i = 0; i < count; i++) w.Write((byte)(value >> (8 * i)));
        }

        public void Dispose()
        {
            stopped = true;
            listener.Stop();
        }
    }
}
