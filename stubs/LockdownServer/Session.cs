// Stand-in for the site's SQL Server: one client connection speaking TDS 7.4.
using System.Buffers.Binary;
using System.Text;
using Microsoft.Data.Sqlite;

namespace LockdownServer;

public class Session
{
    private const byte SQL_BATCH = 0x01, RPC = 0x03, REPLY = 0x04, ATTENTION = 0x06, TRANSACTION_MANAGER = 0x0E, LOGIN7 = 0x10, PRELOGIN = 0x12;
    private const ushort DONE_MORE = 0x01, DONE_ERROR = 0x02, DONE_COUNT = 0x10, DONE_ATTN = 0x20;
    private const ushort SP_EXECUTESQL = 10;
    private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    private static readonly DateTime Epoch = new DateTime(1900, 1, 1);

    private readonly Stream _stream;
    private int _packetSize = 4096;
    private long _nextTransaction = 1;
    private byte[] _transactionId = new byte[8];

    public SqliteConnection Db;
    public string Catalog;
    public SqliteTransaction Transaction;
    public bool FmtOnly, Browse;

    public Session(Stream stream) { _stream = stream; }

    public void Run()
    {
        try
        {
            while (true)
            {
                byte type;
                byte[] message = ReadMessage(out type);
                switch (type)
                {
                    case PRELOGIN: PreLogin(); break;
                    case LOGIN7: if (!Login(message)) return; break;
                    case SQL_BATCH: Batch(message); break;
                    case RPC: Rpc(message); break;
                    case TRANSACTION_MANAGER: TransactionRequest(message); break;
                    // An attention is answered with DONE_ATTN but cancels nothing. Each request
                    // has already been fully answered before the next message is read, while SQL
                    // Server stops the running batch.
                    case ATTENTION: Tokens t = new Tokens(); t.Done(DONE_ATTN, 0, 0, 0xFD); Send(t.ToArray()); break;
                }
            }
        }
        finally
        {
            Transaction?.Dispose();
            Db?.Dispose();
        }
    }

    private byte[] ReadMessage(out byte type)
    {
        MemoryStream message = new MemoryStream();
        byte[] header = new byte[8];
        while (true)
        {
            _stream.ReadExactly(header);
            type = header[0];
            int length = BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2));
            byte[] payload = new byte[length - 8];
            _stream.ReadExactly(payload);
            message.Write(payload);
            if ((header[1] & 0x01) != 0) return message.ToArray();
        }
    }

    private void Send(byte[] data, byte type = REPLY)
    {
        int chunk = _packetSize - 8, offset = 0;
        byte packet = 1;
        do
        {
            int n = Math.Min(chunk, data.Length - offset);
            byte[] header = { type, (byte)(offset + n >= data.Length ? 1 : 0), 0, 0, 0, 0, packet++, 0 };
            BinaryPrimitives.WriteUInt16BigEndian(header.AsSpan(2), (ushort)(n + 8));
            _stream.Write(header);
            _stream.Write(data, offset, n);
            offset += n;
        } while (offset < data.Length);
        _stream.Flush();
    }

    /// <summary>
    /// The client's PRELOGIN payload is never read, so every client gets the same fixed options
    /// back, whereas SQL Server answers according to what the client asked for, such as encryption.
    /// </summary>
    private void PreLogin()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off)
        byte[][] options = { new byte[] { 10, 0, 0x06, 0x40, 0, 0 }, new byte[] { 0x02 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
        MemoryStream data = new MemoryStream();
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            data.WriteByte((byte)i);
            data.WriteByte((byte)(offset >> 8)); data.WriteByte((byte)offset);
            data.WriteByte(0); data.WriteByte((byte)options[i].Length);
            offset += options[i].Length;
        }
        data.WriteByte(0xFF);
        foreach (byte[] o in options) data.Write(o);
        Send(data.ToArray());
    }

    private static string LoginString(byte[] m, int at) =>
        Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);

    private bool Login(byte[] m)
    {
        _packetSize = Math.Max(512, BitConverter.ToInt32(m, 8));
        string user = LoginString(m, 40);
        int passwordAt = BitConverter.ToUInt16(m, 44), passwordLength = BitConverter.ToUInt16(m, 46) * 2;
        byte[] password = new byte[passwordLength];
        for (int i = 0; i < passwordLength; i++)
        {
            byte b = (byte)(m[passwordAt + i] ^ 0xA5);
            password[i] = (byte)((b << 4) | (b >> 4));
        }
        string database = LoginString(m, 68);
        if (database.Length == 0) database = "master";
        Tokens t = new Tokens();
        try
        {
            // Only the sa login with Program.Password is accepted; SQL Server would check any
            // login against its own logins.
            if (!user.Equals("sa", StringComparison.OrdinalIgnoreCase) || Encoding.Unicode.GetString(password) != Program.Password)
                throw new SqlError(18456, "Login failed for user '" + user + "'.");
            Db = Catalogs.Open(database);
            Catalog = database;
        }
        catch (SqlError e)
        {
            t.Error(e);
            t.Done(DONE_ERROR, 0, 0, 0xFD);
            Send(t.ToArray());
            return false;
        }
        t.EnvChange(1, t.BVarchar(database), t.BVarchar("master"));
        t.EnvChange(7, t.BVarbyte(Collation), t.BVarbyte(new byte[0]));
        t.EnvChange(4, t.BVarchar(_packetSize.ToString()), t.BVarchar("4096"));
        t.LoginAck();
        t.Done(0, 0, 0, 0xFD);
        Send(t.ToArray());
        return true;
    }

    private static int SkipHeaders(byte[] m) => m.Length >= 4 ? BitConverter.ToInt32(m, 0) : 0;

    private void Batch(byte[] m)
    {
        int start = SkipHeaders(m);
        Execute(Encoding.Unicode.GetString(m, start, m.Length - start), null, false);
    }

    private void Execute(string sql, Dictionary<string, object> parameters, bool inProc)
    {
        Tokens t = new Tokens();
        byte doneToken = inProc ? (byte)0xFF : (byte)0xFD;
        try
        {
            foreach (Result r in Sql.Run(this, sql, parameters))
            {
                if (r.Columns != null) t.ResultSet(r);
                t.Done((ushort)(DONE_MORE | (r.HasCount ? DONE_COUNT : 0)), (ushort)(r.Columns != null ? 0xC1 : 0), r.Count, doneToken);
            }
            if (inProc)
            {
                t.ReturnStatus(0);
                t.Done(0, 0, 0, 0xFE);
            }
            else
            {
                t.Done(0, 0, 0, 0xFD);
            }
        }
        catch (SqlError e)
        {
            t.Error(e);
            t.Done(DONE_ERROR, 0, 0, inProc ? (byte)0xFE : (byte)0xFD);
        }
        Send(t.ToArray());
    }

    private void Rpc(byte[] m)
    {
        Reader r = new Reader(m, SkipHeaders(m));
        ushort nameLength = r.UInt16();
        string procedure = nameLength == 0xFFFF ? (r.UInt16() == SP_EXECUTESQL ? "sp_executesql" : "?") : r.Unicode(nameLength);
        r.UInt16(); // option flags
        List<KeyValuePair<string, object>> parameters = new List<KeyValuePair<string, object>>();
        while (r.More)
        {
            string name = r.Unicode(r.Byte());
            r.Byte(); // status
            parameters.Add(new KeyValuePair<string, object>(name, r.Value()));
        }
        // Only sp_executesql is carried out; any other procedure, named or given by id, gets error
        // 2812, where SQL Server would run it.
        if (procedure != "sp_executesql")
        {
            Tokens t = new Tokens();
            t.Error(new SqlError(2812, "Could not find stored procedure '" + procedure + "'."));
            t.Done(DONE_ERROR, 0, 0, 0xFE);
            Send(t.ToArray());
            return;
        }
        // The parameter declaration list (the second RPC parameter) is skipped, and values keep
        // the types they arrived with, whereas SQL Server converts them to the declared types.
        Dictionary<string, object> values = parameters.Skip(2).ToDictionary(p => p.Key, p => p.Value);
        Execute((string)parameters[0].Value, values, true);
    }

    private void TransactionRequest(byte[] m)
    {
        Reader r = new Reader(m, SkipHeaders(m));
        ushort request = r.UInt16();
        Tokens t = new Tokens();
        // Only begin, commit and rollback requests act. Any other transaction manager request, and
        // the isolation level sent with begin, get a plain DONE with no effect.
        switch (request)
        {
            case 5: // begin
                Transaction = Db.BeginTransaction();
                _transactionId = BitConverter.GetBytes(_nextTransaction++);
                t.EnvChange(8, t.BVarbyte(_transactionId), t.BVarbyte(new byte[0]));
                break;
            case 7: // commit
            case 8: // rollback
                if (Transaction != null)
                {
                    if (request == 7) Transaction.Commit(); else Transaction.Rollback();
                    Transaction.Dispose();
                    Transaction = null;
                }
                t.EnvChange(request == 7 ? (byte)9 : (byte)10, t.BVarbyte(new byte[0]), t.BVarbyte(_transactionId));
                break;
        }
        t.Done(0, 0, 0, 0xFD);
        Send(t.ToArray());
    }

    /// <summary>Reads the parameters of an RPC request.</summary>
    private class Reader
    {
        private readonly byte[] _m;
        private int _at;
        public Reader(byte[] m, int at) { _m = m; _at = at; }
        public bool More => _at < _m.Length;
        public byte Byte() => _m[_at++];
        public ushort UInt16() { ushort v = BitConverter.ToUInt16(_m, _at); _at += 2; return v; }
        public byte[] Bytes(int n) { byte[] b = new byte[n]; Array.Copy(_m, _at, b, 0, n); _at += n; return b; }
        public string Unicode(int chars) => Encoding.Unicode.GetString(Bytes(chars * 2));

        /// <summary>TYPE_INFO followed by the value.</summary>
        public object Value()
        {
            byte type = Byte();
            switch (type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x6E:
                {
                    Byte(); // max length
                    int n = Byte();
                    if (n == 0) return null;
                    byte[] v = Bytes(n);
                    return type switch
                    {
                        0x26 => n switch { 1 => (object)(int)v[0], 2 => (int)BitConverter.ToInt16(v), 4 => BitConverter.ToInt32(v), _ => BitConverter.ToInt64(v) },
                        0x68 => v[0] != 0,
                        0x6D => n == 4 ? (double)BitConverter.ToSingle(v) : BitConverter.ToDouble(v),
                        0x6E => n == 4 ? BitConverter.ToInt32(v) / 10000m : (((long)BitConverter.ToInt32(v, 0) << 32) | BitConverter.ToUInt32(v, 4)) / 10000m,
                        _ => n == 4 ? Epoch.AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                                    : Epoch.AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) / 0.3)),
                    };
                }
                case 0x6A: case 0x6C:
                {
                    Byte(); Byte(); byte scale = Byte();
                    int n = Byte();
                    if (n == 0) return null;
                    bool positive = Byte() == 1;
                    byte[] magnitude = Bytes(n - 1);
                    decimal value = (decimal)new System.Numerics.BigInteger(magnitude.Concat(new byte[] { 0 }).ToArray());
                    for (int i = 0; i < scale; i++) value /= 10;
                    return positive ? value : -value;
                }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                {
                    ushort max = UInt16();
                    Bytes(5); // collation
                    Encoding text = type == 0xE7 || type == 0xEF ? Encoding.Unicode : Encoding.Latin1;
                    if (max == 0xFFFF)
                    {
                        ulong total = BitConverter.ToUInt64(Bytes(8));
                        if (total == ulong.MaxValue) return null;
                        MemoryStream s = new MemoryStream();
                        int chunk;
                        while ((chunk = BitConverter.ToInt32(Bytes(4))) != 0) s.Write(Bytes(chunk));
                        return text.GetString(s.ToArray());
                    }
                    ushort length = UInt16();
                    return length == 0xFFFF ? null : text.GetString(Bytes(length));
                }
                default:
                    throw new SqlError(8016, "Unsupported parameter type 0x" + type.ToString("X2"));
            }
        }
    }

    /// <summary>Writes the tokens of a reply.</summary>
    private class Tokens
    {
        private readonly MemoryStream _s = new MemoryStream();
        private readonly BinaryWriter _w;
        public Tokens() { _w = new BinaryWriter(_s, Encoding.Unicode); }
        public byte[] ToArray() => _s.ToArray();

        public byte[] BVarchar(string s) { byte[] b = Encoding.Unicode.GetBytes(s); return new[] { (byte)s.Length }.Concat(b).ToArray(); }
        public byte[] BVarbyte(byte[] b) => new[] { (byte)b.Length }.Concat(b).ToArray();
        private void UsVarchar(string s) { _w.Write((ushort)s.Length); _w.Write(Encoding.Unicode.GetBytes(s)); }

        private void WithLength(byte token, Action body)
        {
            _w.Write(token);
            long at = _s.Position;
            _w.Write((ushort)0);
            body();
            long end = _s.Position;
            _s.Position = at;
            _w.Write((ushort)(end - at - 2));
            _s.Position = end;
        }

        public void EnvChange(byte type, byte[] newValue, byte[] oldValue) =>
            WithLength(0xE3, () => { _w.Write(type); _w.Write(newValue); _w.Write(oldValue); });

        public void LoginAck() => WithLength(0xAD, () =>
        {
            _w.Write((byte)1);
            _w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            _w.Write(BVarchar("Lockdown stand-in"));
            _w.Write(new byte[] { 10, 0, 0x06, 0x40 });
        });

        public void Error(SqlError e) => WithLength(0xAA, () =>
        {
            _w.Write(e.Number);
            _w.Write((byte)1);
            // Severity is fixed at 14 for a failed login and 16 for everything else, and state and
            // line number are always 1, unlike SQL Server, which reports each error's own values.
            _w.Write((byte)(e.Number == 18456 ? 14 : 16));
            UsVarchar(e.Message);
            _w.Write(BVarchar(Program.Instance));
            _w.Write(BVarchar(""));
            _w.Write(1);
        });

        public void Done(ushort status, ushort command, long count, byte token)
        {
            _w.Write(token);
            _w.Write(status);
            _w.Write(command);
            _w.Write(count);
        }

        public void ReturnStatus(int value) { _w.Write((byte)0x79); _w.Write(value); }

        public void ResultSet(Result r)
        {
            _w.Write((byte)0x81);
            _w.Write((ushort)r.Columns.Count);
            foreach (Column c in r.Columns)
            {
                _w.Write(0u);
                // nullable, updatable (read/write unknown, as SQL Server marks base columns), identity
                _w.Write((ushort)(0x01 | 0x08 | (c.IsIdentity ? 0x10 : 0)));
                switch (c.Type)
                {
                    case ColumnType.Int: _w.Write((byte)0x26); _w.Write((byte)4); break;
                    case ColumnType.BigInt: _w.Write((byte)0x26); _w.Write((byte)8); break;
                    case ColumnType.Bit: _w.Write((byte)0x68); _w.Write((byte)1); break;
                    case ColumnType.Float: _w.Write((byte)0x6D); _w.Write((byte)8); break;
                    case ColumnType.DateTime: _w.Write((byte)0x6F); _w.Write((byte)8); break;
                    // Every column not of the five listed types goes out as nvarchar with a fixed
                    // 8000-byte maximum and the session collation, whatever its declared type or
                    // size.
                    default: _w.Write((byte)0xE7); _w.Write((ushort)8000); _w.Write(Collation); break;
                }
                _w.Write(BVarchar(c.Name));
            }
            if (r.Browse)
            {
                WithLength(0xA4, () =>
                {
                    foreach (string table in r.Tables) { _w.Write((byte)1); UsVarchar(table); }
                });
                WithLength(0xA5, () =>
                {
                    for (int i = 0; i < r.Columns.Count; i++)
                    {
                        Column c = r.Columns[i];
                        bool renamed = c.Table > 0 && c.BaseName != null && c.BaseName != c.Name;
                        _w.Write((byte)(i + 1));
                        _w.Write((byte)c.Table);
                        _w.Write((byte)((c.Table == 0 ? 0x04 : 0) | (c.IsKey ? 0x08 : 0) | (renamed ? 0x20 : 0)));
                        if (renamed) _w.Write(BVarchar(c.BaseName));
                    }
                });
            }
            foreach (object[] row in r.Rows)
            {
                _w.Write((byte)0xD1);
                for (int i = 0; i < row.Length; i++) WriteValue(r.Columns[i].Type, row[i]);
            }
        }

        private void WriteValue(ColumnType type, object v)
        {
            bool isNull = v == null || v is DBNull;
            DateTime? date = null;
            if (!isNull && type == ColumnType.DateTime)
            {
                date = v is string s ? Catalogs.ParseDate(s) : null;
                isNull = date == null;
            }
            if (type == ColumnType.NVarChar)
            {
                if (isNull) { _w.Write((ushort)0xFFFF); return; }
                string text = v is double d ? d.ToString(System.Globalization.CultureInfo.InvariantCulture) : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
                byte[] b = Encoding.Unicode.GetBytes(text);
                _w.Write((ushort)b.Length);
                _w.Write(b);
                return;
            }
            if (isNull) { _w.Write((byte)0); return; }
            switch (type)
            {
                case ColumnType.Int: _w.Write((byte)4); _w.Write(Convert.ToInt32(v)); break;
                case ColumnType.BigInt: _w.Write((byte)8); _w.Write(Convert.ToInt64(v)); break;
                case ColumnType.Bit: _w.Write((byte)1); _w.Write((byte)(Convert.ToInt64(v) != 0 ? 1 : 0)); break;
                case ColumnType.Float: _w.Write((byte)8); _w.Write(Convert.ToDouble(v)); break;
                case ColumnType.DateTime:
                    _w.Write((byte)8);
                    _w.Write((date.Value.Date - Epoch).Days);
                    _w.Write((uint)Math.Round(date.Value.TimeOfDay.TotalMilliseconds * 0.3));
                    break;
            }
        }
    }
}
