// Stand-in for Microsoft SQL Server's network side: the TDS 7.4 messages Microsoft.Data.SqlClient sends with
// Encrypt=False (prelogin, login7, SQL batch, RPC sp_executesql, transaction manager requests, attention) and the
// token stream it reads back (LOGINACK, ENVCHANGE, COLMETADATA, ROW, DONE, ERROR, RETURNSTATUS).
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;

namespace Stubs.SqlServer;

/// <summary>
/// Serves one Microsoft.Data.SqlClient connection over unencrypted TDS. RunAsync reads each
/// message, joining packets until the end-of-message bit. It passes the message by packet type to
/// prelogin, login, SQL batch, RPC or transaction-manager handling, then sends back the token
/// stream built by a TokenWriter, split into packets of the negotiated size. Statements run against
/// the in-memory Session, and WriteOutcome turns their results into COLMETADATA, ROW, DONE and
/// ENVCHANGE tokens. Certain request-reading exceptions become an error 8009 reply rather than
/// closing the connection. Unlike SQL Server, this stub offers no encryption, checks no
/// credentials, and runs sp_executesql as its only RPC.
/// </summary>
public sealed class TdsSession
{
    const byte PktSqlBatch = 1, PktRpc = 3, PktReply = 4, PktAttention = 6, PktTransaction = 14, PktLogin7 = 16, PktPrelogin = 18;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General, LCID 1033, CI_AS
    static int _nextSpid = 51;

    readonly NetworkStream _stream;
    readonly Session _session;
    readonly int _spid = Interlocked.Increment(ref _nextSpid);
    int _packetSize = 4096;

    public TdsSession(NetworkStream stream, Database db)
    {
        _stream = stream;
        _session = new Session(db);
    }

    public async Task RunAsync()
    {
        try
        {
            while (true)
            {
                var (type, status, payload) = await ReadMessageAsync();
                if (payload == null) return;
                if ((status & 0x18) != 0) _session.Reset();
                var w = new TokenWriter();
                if ((status & 0x18) != 0) w.EnvChange(18, Array.Empty<byte>(), Array.Empty<byte>(), binary: true);
                if (type == PktPrelogin) { await SendAsync(Prelogin(payload)); continue; }
                try
                {
                    switch (type)
                    {
                        case PktLogin7: Login(payload, w); break;
                        case PktSqlBatch: SqlBatch(payload, w); break;
                        case PktRpc: Rpc(payload, w); break;
                        case PktTransaction: Transaction(payload, w); break;
                        case PktAttention: w.Done(0x20, 0, 0); break;
                        default: w.Error(0, $"TDS packet type {type} is not handled.", 20); w.Done(0x02, 0, 0); break;
                    }
                }
                catch (Exception e) when (e is NotSupportedException or ArgumentException or IndexOutOfRangeException or FormatException)
                {
                    w = new TokenWriter();
                    w.Error(8009, "The stand-in could not read the request: " + e.Message, 16);
                    w.Done(0x02, 0, 0);
                }
                await SendAsync(w.ToArray());
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally
        {
            _session.Close();
            _stream.Dispose();
        }
    }

    async Task<(byte, byte, byte[])> ReadMessageAsync()
    {
        var body = new MemoryStream();
        var header = new byte[8];
        byte type = 0, status, first = 0;
        bool isFirst = true;
        do
        {
            if (!await ReadExactAsync(header)) return (0, 0, null);
            type = header[0];
            status = header[1];
            if (isFirst) { first = status; isFirst = false; }
            int len = BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2));
            var part = new byte[len - 8];
            if (!await ReadExactAsync(part)) return (0, 0, null);
            body.Write(part);
        } while ((status & 0x01) == 0);
        return (type, first, body.ToArray());
    }

    async Task<bool> ReadExactAsync(byte[] buf)
    {
        int read = 0;
        while (read < buf.Length)
        {
            int n = await _stream.ReadAsync(buf.AsMemory(read));
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    async Task SendAsync(byte[] data)
    {
        int max = _packetSize - 8, offset = 0;
        byte packetId = 1;
        do
        {
            int n = Math.Min(max, data.Length - offset);
            var pkt = new byte[n + 8];
            pkt[0] = PktReply;
            pkt[1] = (byte)(offset + n >= data.Length ? 1 : 0);
            BinaryPrimitives.WriteUInt16BigEndian(pkt.AsSpan(2), (ushort)(n + 8));
            BinaryPrimitives.WriteUInt16BigEndian(pkt.AsSpan(4), (ushort)_spid);
            pkt[6] = packetId++;
            Array.Copy(data, offset, pkt, 8, n);
            await _stream.WriteAsync(pkt);
            offset += n;
        } while (offset < data.Length);
        await _stream.FlushAsync();
    }

    /// <summary>
    /// The request is ignored, and the reply always states ENCRYPT_NOT_SUP with MARS off, so the
    /// client must use Encrypt=False. SQL Server instead negotiates encryption from the client's
    /// options and can require TLS.
    /// </summary>
    static byte[] Prelogin(byte[] request)
    {
        // Options: VERSION, ENCRYPTION (ENCRYPT_NOT_SUP), INSTOPT, THREADID, MARS; then the terminator and data.
        var options = new (byte token, byte[] data)[]
        {
            (0, new byte[] { 16, 0, 0x03, 0xE8, 0, 0 }),
            (1, new byte[] { 2 }),
            (2, new byte[] { 0 }),
            (3, Array.Empty<byte>()),
            (4, new byte[] { 0 }),
        };
        var ms = new MemoryStream();
        int dataOffset = options.Length * 5 + 1;
        foreach (var (token, data) in options)
        {
            ms.WriteByte(token);
            ms.WriteByte((byte)(dataOffset >> 8)); ms.WriteByte((byte)dataOffset);
            ms.WriteByte((byte)(data.Length >> 8)); ms.WriteByte((byte)data.Length);
            dataOffset += data.Length;
        }
        ms.WriteByte(0xFF);
        foreach (var (_, data) in options) ms.Write(data);
        return ms.ToArray();
    }

    /// <summary>
    /// Only the requested packet size, database name and feature-extension flag are read. User name
    /// and password are never checked, whereas SQL Server rejects bad credentials with error 18456
    /// instead of sending LOGINACK.
    /// </summary>
    void Login(byte[] p, TokenWriter w)
    {
        int requested = BinaryPrimitives.ReadInt32LittleEndian(p.AsSpan(8));
        string database = ReadLoginString(p, 68);
        bool hasExtension = (p[27] & 0x10) != 0;
        _session.DatabaseName = string.IsNullOrEmpty(database) ? "master" : database;
        w.EnvChange(1, _session.DatabaseName, "master");
        w.Info(5701, $"Changed database context to '{_session.DatabaseName}'.");
        w.EnvChange(7, Collation, Array.Empty<byte>(), binary: true);
        w.EnvChange(2, "us_english", "");
        w.LoginAck();
        if (requested >= 512 && requested <= 32767) _packetSize = requested;
        w.EnvChange(4, _packetSize.ToString(), "4096");
        if (hasExtension) w.FeatureExtAck();
        w.Done(0, 0, 0);
    }

    static string ReadLoginString(byte[] p, int at)
    {
        int offset = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(at));
        int chars = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(at + 2));
        return Encoding.Unicode.GetString(p, offset, chars * 2);
    }

    static int SkipAllHeaders(byte[] p) =>
        p.Length >= 4 ? BinaryPrimitives.ReadInt32LittleEndian(p) : 0;

    void SqlBatch(byte[] p, TokenWriter w)
    {
        int at = SkipAllHeaders(p);
        string sql = Encoding.Unicode.GetString(p, at, p.Length - at);
        WriteOutcome(_session.ExecuteBatch(sql, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)), w, inProc: false);
    }

    void Rpc(byte[] p, TokenWriter w)
    {
        var r = new TdsReader(p, SkipAllHeaders(p));
        while (r.Remaining > 0)
        {
            string procName;
            int nameLen = r.UInt16();
            if (nameLen == 0xFFFF)
            {
                int id = r.UInt16();
                procName = id switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "proc" + id };
            }
            else procName = r.Unicode(nameLen);
            r.UInt16(); // option flags
            var positional = new List<object>();
            var named = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            while (r.Remaining > 0 && r.Peek() != 0x80 && r.Peek() != 0xFF && r.Peek() != 0xFE)
            {
                string name = r.Unicode(r.Byte());
                r.Byte(); // status flags
                object value = r.TypedValue();
                positional.Add(value);
                if (name.Length > 0) named[name] = value;
            }
            // Only sp_executesql runs here. By-id requests such as sp_prepare, sp_execute or
            // sp_prepexec, and every named procedure, get error 2812, while SQL Server executes
            // them.
            if (procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                string stmt = positional.Count > 0 ? positional[0] as string : null;
                var vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (var (k, v) in named)
                    if (!k.Equals("@stmt", StringComparison.OrdinalIgnoreCase) && !k.Equals("@params", StringComparison.OrdinalIgnoreCase))
                        vars[k] = v;
                WriteOutcome(_session.ExecuteBatch(stmt ?? "", vars), w, inProc: true);
            }
            else
            {
                w.Error(2812, $"Could not find stored procedure '{procName}'.", 16);
                w.DoneProc(0x02, 0, 0);
            }
            if (r.Remaining > 0) r.Byte(); // batch separator
        }
    }

    void WriteOutcome(BatchOutcome outcome, TokenWriter w, bool inProc)
    {
        var items = outcome.Items;
        for (int i = 0; i < items.Count; i++)
        {
            var item = items[i];
            switch (item)
            {
                case ResultSet rs:
                    w.ColMetadata(rs.Columns);
                    foreach (var row in rs.Rows) w.Row(rs.Columns, row);
                    w.Done(0x10 | 0x01, 0xC1, rs.Rows.Count, inProc);
                    break;
                case RowCount rc:
                    w.Done(0x10 | 0x01, rc.Command, rc.Count, inProc);
                    break;
                case TransactionChange tc:
                    if (tc.Began) w.EnvChange(8, BitConverter.GetBytes(tc.Descriptor), Array.Empty<byte>(), binary: true);
                    else w.EnvChange(tc.Committed ? (byte)9 : (byte)10, Array.Empty<byte>(), BitConverter.GetBytes(tc.Descriptor), binary: true);
                    break;
            }
        }
        if (outcome.Error != null)
        {
            w.Error(outcome.Error.Number, outcome.Error.Message, outcome.Error.Class);
            w.Done(0x02 | 0x01, 0, 0, inProc);
        }
        if (inProc)
        {
            w.ReturnStatus(0);
            w.DoneProc((ushort)(outcome.Error != null ? 0x02 : 0), 0, 0);
        }
        else w.Done(0, 0, 0);
    }

    void Transaction(byte[] p, TokenWriter w)
    {
        var r = new TdsReader(p, SkipAllHeaders(p));
        int request = r.UInt16();
        string sql = request switch { 5 => "BEGIN TRANSACTION", 7 => "COMMIT TRANSACTION", 8 => "ROLLBACK TRANSACTION", 9 => "SAVE TRANSACTION", _ => null };
        if (sql == null)
        {
            w.Error(0, $"Transaction request {request} is not handled.", 16);
            w.Done(0x02, 0, 0);
            return;
        }
        var outcome = _session.ExecuteBatch(sql, new Dictionary<string, object>());
        WriteOutcome(outcome, w, inProc: false);
    }
}

/// <summary>Reads the values of an RPC request.</summary>
sealed class TdsReader
{
    readonly byte[] _p;
    int _at;

    public TdsReader(byte[] p, int at) { _p = p; _at = at; }

    public int Remaining => _p.Length - _at;
    public byte Peek() => _p[_at];
    public byte Byte() => _p[_at++];
    public int UInt16() { int v = BinaryPrimitives.ReadUInt16LittleEndian(_p.AsSpan(_at)); _at += 2; return v; }
    public int Int32() { int v = BinaryPrimitives.ReadInt32LittleEndian(_p.AsSpan(_at)); _at += 4; return v; }
    public long Int64() { long v = BinaryPrimitives.ReadInt64LittleEndian(_p.AsSpan(_at)); _at += 8; return v; }
    public byte[] Bytes(int n) { var b = _p.AsSpan(_at, n).ToArray(); _at += n; return b; }
    public string Unicode(int chars) { var s = Encoding.Unicode.GetString(_p, _at, chars * 2); _at += chars * 2; return s; }

    byte[] Plp()
    {
        ulong total = (ulong)Int64();
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true)
        {
            int chunk = Int32();
            if (chunk == 0) break;
            ms.Write(_p, _at, chunk);
            _at += chunk;
        }
        return ms.ToArray();
    }

    /// <summary>Reads TYPE_INFO followed by the value and returns it as a CLR value (DBNull for null).</summary>
    public object TypedValue()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x26: // INTN
            {
                Byte();
                int len = Byte();
                return len switch { 0 => DBNull.Value, 1 => (object)(int)Byte(), 2 => (int)(short)UInt16(), 4 => Int32(), _ => Int64() };
            }
            case 0x30: return (int)Byte();
            case 0x34: return (int)(short)UInt16();
            case 0x38: return Int32();
            case 0x7F: return Int64();
            case 0x32: return Byte() != 0;
            case 0x68: // BITN
            {
                Byte();
                int len = Byte();
                return len == 0 ? DBNull.Value : Byte() != 0;
            }
            case 0x6D: // FLTN
            {
                Byte();
                int len = Byte();
                if (len == 0) return DBNull.Value;
                if (len == 4) return (double)BitConverter.ToSingle(Bytes(4));
                return BitConverter.ToDouble(Bytes(8));
            }
            case 0x3E: return BitConverter.ToDouble(Bytes(8));
            case 0x3B: return (double)BitConverter.ToSingle(Bytes(4));
            case 0x6E: // MONEYN
            {
                Byte();
                int len = Byte();
                if (len == 0) return DBNull.Value;
                if (len == 4) return Int32() / 10000m;
                long hi = (uint)Int32(), lo = (uint)Int32();
                return ((hi << 32) | lo) / 10000m;
            }
            case 0x6A: case 0x6C: // DECIMALN, NUMERICN
            {
                Byte();
                Byte();
                int scale = Byte();
                int len = Byte();
                if (len == 0) return DBNull.Value;
                bool positive = Byte() == 1;
                var mag = Bytes(len - 1);
                var ints = new int[4];
                for (int i = 0; i < mag.Length && i < 16; i++) ints[i / 4] |= mag[i] << (8 * (i % 4));
                return new decimal(ints[0], ints[1], ints[2], !positive, (byte)scale);
            }
            case 0x24: // GUID
            {
                Byte();
                int len = Byte();
                return len == 0 ? DBNull.Value : new Guid(Bytes(16));
            }
            case 0x6F: // DATETIMEN
            {
                Byte();
                int len = Byte();
                if (len == 0) return DBNull.Value;
                if (len == 4) { int d = UInt16(), m = UInt16(); return new DateTime(1900, 1, 1).AddDays(d).AddMinutes(m); }
                int days = Int32();
                uint ticks = (uint)Int32();
                return new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks * 10000000.0 / 300));
            }
            case 0x28: // DATEN
            {
                int len = Byte();
                return len == 0 ? DBNull.Value : DateTime.MinValue.AddDays(ReadUInt(3));
            }
            case 0x29: case 0x2A: case 0x2B: // TIMEN, DATETIME2N, DATETIMEOFFSETN
            {
                int scale = Byte();
                int len = Byte();
                if (len == 0) return DBNull.Value;
                int timeLen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                long t = ReadUInt(timeLen);
                for (int i = scale; i < 7; i++) t *= 10;
                if (type == 0x29) return new TimeSpan(t);
                var dt = DateTime.MinValue.AddDays(ReadUInt(3)).AddTicks(t);
                if (type == 0x2B) { int offsetMin = (short)UInt16(); return new DateTimeOffset(dt.AddMinutes(offsetMin), TimeSpan.FromMinutes(offsetMin)).DateTime; }
                return dt;
            }
            case 0xE7: case 0xA7: case 0xEF: case 0xAF: // NVARCHAR, VARCHAR, NCHAR, CHAR
            {
                int max = UInt16();
                Bytes(5);
                bool unicode = type == 0xE7 || type == 0xEF;
                byte[] data;
                if (max == 0xFFFF) data = Plp();
                else
                {
                    int len = UInt16();
                    data = len == 0xFFFF ? null : Bytes(len);
                }
                if (data == null) return DBNull.Value;
                return unicode ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
            }
            case 0xA5: case 0xAD: // VARBINARY, BINARY
            {
                int max = UInt16();
                byte[] data;
                if (max == 0xFFFF) data = Plp();
                else
                {
                    int len = UInt16();
                    data = len == 0xFFFF ? null : Bytes(len);
                }
                return data == null ? DBNull.Value : data;
            }
            case 0x63: case 0x23: case 0x22: // NTEXT, TEXT, IMAGE
            {
                Int32();
                if (type != 0x22) Bytes(5);
                int tables = Byte();
                for (int i = 0; i < tables; i++) Unicode(UInt16());
                int ptrLen = Byte();
                if (ptrLen == 0) return DBNull.Value;
                Bytes(ptrLen + 8);
                var data = Bytes(Int32());
                return type == 0x63 ? Encoding.Unicode.GetString(data) : type == 0x23 ? Encoding.Latin1.GetString(data) : data;
            }
            case 0x62: // SQL_VARIANT
            {
                Int32();
                int len = Int32();
                if (len == 0) return DBNull.Value;
                int end = _at + len;
                byte baseType = Byte();
                int propLen = Byte();
                var props = Bytes(propLen);
                int dataLen = end - _at;
                object v = baseType switch
                {
                    0x38 => Int32(),
                    0x7F => Int64(),
                    0x34 => (int)(short)UInt16(),
                    0x30 => (int)Byte(),
                    0x32 => Byte() != 0,
                    0x3E => BitConverter.ToDouble(Bytes(8)),
                    0x24 => new Guid(Bytes(16)),
                    0xE7 or 0xEF => Encoding.Unicode.GetString(Bytes(dataLen)),
                    0xA7 or 0xAF => Encoding.Latin1.GetString(Bytes(dataLen)),
                    0xA5 or 0xAD => Bytes(dataLen),
                    _ => null,
                };
                _at = end;
                return v ?? throw new NotSupportedException($"sql_variant base type 0x{baseType:X2}");
            }
            default:
                throw new NotSupportedException($"parameter type 0x{type:X2}");
        }
    }

    long ReadUInt(int n)
    {
        long v = 0;
        for (int i = 0; i < n; i++) v |= (long)Byte() << (8 * i);
        return v;
    }
}

/// <summary>Builds the token stream of one reply.</summary>
sealed class TokenWriter
{
    readonly MemoryStream _ms = new();
    readonly BinaryWriter _w;

    public TokenWriter() { _w = new BinaryWriter(_ms, Encoding.Unicode); }

    public byte[] ToArray() { _w.Flush(); return _ms.ToArray(); }

    void BVarChar(string s) { _w.Write((byte)s.Length); _w.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { _w.Write((ushort)s.Length); _w.Write(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, string newValue, string oldValue)
    {
        _w.Write((byte)0xE3);
        _w.Write((ushort)(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2));
        _w.Write(type);
        BVarChar(newValue);
        BVarChar(oldValue);
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue, bool binary)
    {
        _w.Write((byte)0xE3);
        _w.Write((ushort)(1 + 1 + newValue.Length + 1 + oldValue.Length));
        _w.Write(type);
        _w.Write((byte)newValue.Length); _w.Write(newValue);
        _w.Write((byte)oldValue.Length); _w.Write(oldValue);
    }

    /// <summary>
    /// The TDS version and server version bytes are fixed, whatever the client asked for. SQL
    /// Server reports the TDS version it agreed to and its own build.
    /// </summary>
    public void LoginAck()
    {
        const string prog = "Microsoft SQL Server";
        _w.Write((byte)0xAD);
        _w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
        _w.Write((byte)1);
        _w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        BVarChar(prog);
        _w.Write(new byte[] { 16, 0, 0x03, 0xE8 });
    }

    /// <summary>
    /// Writes only the terminator, so no feature is acknowledged. SQL Server acknowledges each
    /// requested feature it supports.
    /// </summary>
    public void FeatureExtAck()
    {
        _w.Write((byte)0xAE);
        _w.Write((byte)0xFF);
    }

    /// <summary>
    /// The server name, empty procedure name and line number 1 are fixed here. SQL Server fills in
    /// its instance name and the real procedure and line of the statement that raised the message.
    /// </summary>
    void Message(byte token, int number, string message, byte cls)
    {
        const string server = "stand-in";
        _w.Write(token);
        _w.Write((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4));
        _w.Write(number);
        _w.Write((byte)1);
        _w.Write(cls);
        UsVarChar(message);
        BVarChar(server);
        BVarChar("");
        _w.Write(1);
    }

    public void Info(int number, string message) => Message(0xAB, number, message, 0);
    public void Error(int number, string message, byte cls) => Message(0xAA, number, message, cls);

    public void Done(ushort status, ushort curCmd, long count, bool inProc = false)
    {
        _w.Write(inProc ? (byte)0xFF : (byte)0xFD);
        _w.Write(status);
        _w.Write(curCmd);
        _w.Write(count);
    }

    public void DoneProc(ushort status, ushort curCmd, long count)
    {
        _w.Write((byte)0xFE);
        _w.Write(status);
        _w.Write(curCmd);
        _w.Write(count);
    }

    public void ReturnStatus(int value) { _w.Write((byte)0x79); _w.Write(value); }

    public void ColMetadata(IReadOnlyList<Column> columns)
    {
        _w.Write((byte)0x81);
        _w.Write((ushort)columns.Count);
        foreach (var c in columns)
        {
            _w.Write(0); // user type
            _w.Write((ushort)0x0009); // nullable, updatable unknown
            switch (c.Type)
            {
                case ColType.Int: _w.Write((byte)0x26); _w.Write((byte)4); break;
                case ColType.BigInt: _w.Write((byte)0x26); _w.Write((byte)8); break;
                case ColType.SmallInt: _w.Write((byte)0x26); _w.Write((byte)2); break;
                case ColType.TinyInt: _w.Write((byte)0x26); _w.Write((byte)1); break;
                case ColType.Bit: _w.Write((byte)0x68); _w.Write((byte)1); break;
                case ColType.Float: _w.Write((byte)0x6D); _w.Write((byte)8); break;
                case ColType.Money: _w.Write((byte)0x6E); _w.Write((byte)8); break;
                case ColType.Decimal: _w.Write((byte)0x6A); _w.Write((byte)17); _w.Write(c.Precision); _w.Write(c.Scale); break;
                case ColType.Guid: _w.Write((byte)0x24); _w.Write((byte)16); break;
                case ColType.DateTime: _w.Write((byte)0x6F); _w.Write((byte)8); break;
                case ColType.DateTime2: _w.Write((byte)0x2A); _w.Write((byte)7); break;
                case ColType.Date: _w.Write((byte)0x28); break;
                // Every NVARCHAR column is declared with the 8000-byte maximum, where SQL Server
                // reports each column's declared length.
                case ColType.NVarChar:
                    _w.Write((byte)0xE7); _w.Write((ushort)8000); _w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 });
                    break;
                case ColType.NVarCharMax:
                    _w.Write((byte)0xE7); _w.Write((ushort)0xFFFF); _w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 });
                    break;
                case ColType.VarBinaryMax: _w.Write((byte)0xA5); _w.Write((ushort)0xFFFF); break;
            }
            BVarChar(c.Name ?? "");
        }
    }

    public void Row(IReadOnlyList<Column> columns, object[] values)
    {
        _w.Write((byte)0xD1);
        for (int i = 0; i < columns.Count; i++)
        {
            var c = columns[i];
            object v = values[i];
            if (v == null || v is DBNull)
            {
                if (c.Type is ColType.NVarChar) _w.Write((ushort)0xFFFF);
                else if (c.Type is ColType.NVarCharMax or ColType.VarBinaryMax) _w.Write(ulong.MaxValue);
                else _w.Write((byte)0);
                continue;
            }
            switch (c.Type)
            {
                case ColType.Int: _w.Write((byte)4); _w.Write(Convert.ToInt32(v)); break;
                case ColType.BigInt: _w.Write((byte)8); _w.Write(Convert.ToInt64(v)); break;
                case ColType.SmallInt: _w.Write((byte)2); _w.Write(Convert.ToInt16(v)); break;
                case ColType.TinyInt: _w.Write((byte)1); _w.Write(Convert.ToByte(v)); break;
                case ColType.Bit: _w.Write((byte)1); _w.Write((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
                case ColType.Float: _w.Write((byte)8); _w.Write(Convert.ToDouble(v)); break;
                case ColType.Money:
                {
                    long units = (long)Math.Round(Convert.ToDecimal(v) * 10000m);
                    _w.Write((byte)8); _w.Write((int)(units >> 32)); _w.Write((uint)units);
                    break;
                }
                case ColType.Decimal:
                {
                    decimal d = Math.Round(Convert.ToDecimal(v), c.Scale, MidpointRounding.AwayFromZero);
                    var bits = decimal.GetBits(d);
                    int scale = (bits[3] >> 16) & 0xFF;
                    var mag = new System.Numerics.BigInteger(new decimal(bits[0], bits[1], bits[2], false, 0));
                    for (int s = scale; s < c.Scale; s++) mag *= 10;
                    var bytes = new byte[16];
                    mag.ToByteArray(isUnsigned: true).CopyTo(bytes, 0);
                    _w.Write((byte)17);
                    _w.Write((byte)(d < 0 ? 0 : 1));
                    _w.Write(bytes);
                    break;
                }
                case ColType.Guid: _w.Write((byte)16); _w.Write(((Guid)v).ToByteArray()); break;
                case ColType.DateTime:
                {
                    var dt = (DateTime)v;
                    var since = dt - new DateTime(1900, 1, 1);
                    int days = (int)Math.Floor(since.TotalDays);
                    long ticks = (dt - new DateTime(1900, 1, 1).AddDays(days)).Ticks;
                    uint parts = (uint)Math.Round(ticks * 300.0 / TimeSpan.TicksPerSecond);
                    if (parts >= 300u * 86400) { days++; parts = 0; }
                    _w.Write((byte)8); _w.Write(days); _w.Write(parts);
                    break;
                }
                case ColType.DateTime2:
                {
                    var dt = (DateTime)v;
                    _w.Write((byte)8);
                    WriteUInt(dt.TimeOfDay.Ticks, 5);
                    WriteUInt((long)(dt.Date - DateTime.MinValue).TotalDays, 3);
                    break;
                }
                case ColType.Date:
                    _w.Write((byte)3);
                    WriteUInt((long)(((DateTime)v).Date - DateTime.MinValue).TotalDays, 3);
                    break;
                case ColType.NVarChar:
                {
                    var b = Encoding.Unicode.GetBytes((string)v);
                    _w.Write((ushort)b.Length); _w.Write(b);
                    break;
                }
                case ColType.NVarCharMax: Plp(Encoding.Unicode.GetBytes((string)v)); break;
                case ColType.VarBinaryMax: Plp((byte[])v); break;
            }
        }
    }

    void Plp(byte[] data)
    {
        _w.Write((ulong)data.Length);
        if (data.Length > 0) { _w.Write(data.Length); _w.Write(data); }
        _w.Write(0);
    }

    void WriteUInt(long v, int n)
    {
        for (int i = 0; i < n; i++) _w.Write((byte)(v >> (8 * i)));
    }
}
