// Stand-in for Microsoft SQL Server, for the tests and the example only; it is not a real server.
// One client connection: PRELOGIN, LOGIN7, SQL batches, sp_executesql RPCs and transaction requests.
using System.Numerics;
using System.Text;
using Npgsql;

namespace SqlServerStandIn;

sealed class Session
{
    readonly TdsStream tds;
    readonly NpgsqlConnection pg;
    readonly string database;
    long descriptor;
    bool inTransaction;
    static int nextSpid = 51;

    public Session(Stream stream, string pgConnectionString, string database)
    {
        tds = new TdsStream(stream) { Spid = (ushort)Interlocked.Increment(ref nextSpid) };
        this.database = database;
        pg = new NpgsqlConnection(pgConnectionString);
        pg.Open();
        using var cmd = new NpgsqlCommand("SET DateStyle='ISO, DMY'", pg);
        cmd.ExecuteNonQuery();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var message = tds.ReadMessage(out byte type, out byte status);
                if (message == null) return;
                if ((status & 0x18) != 0 && inTransaction) Rollback();
                var t = new TokenWriter();
                try
                {
                    switch (type)
                    {
                        case 0x12: tds.WriteMessage(0x04, PreLogin()); continue;
                        case 0x10: Login(message, t); break;
                        case 0x01: Batch(message, t); break;
                        case 0x03: Rpc(message, t); break;
                        case 0x0E: TransactionRequest(message, t); break;
                        case 0x06: t.Done(0xFD, 0x0020, 0, 0); break;
                        default: t.Error($"Unsupported TDS message type 0x{type:X2}"); t.Done(0xFD, 0x02, 0, 0); break;
                    }
                }
                catch (Exception e) when (e is not IOException)
                {
                    Console.Error.WriteLine($"session {tds.Spid}: {e}");
                    t = new TokenWriter();
                    t.Error("stand-in internal error: " + e.Message);
                    t.Done(0xFD, 0x02, 0, 0);
                }
                tds.WriteMessage(0x04, t.ToArray());
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine($"session {tds.Spid}: {e}"); }
        finally { pg.Dispose(); }
    }

    static byte[] PreLogin()
    {
        // option table: VERSION, ENCRYPTION, INSTOPT, THREADID, MARS, terminator
        var options = new (byte token, byte[] data)[]
        {
            (0, new byte[] { 0x0C, 0x00, 0x07, 0xD0, 0x00, 0x00 }),
            (1, new byte[] { 0x02 }),
            (2, new byte[] { 0x00 }),
            (3, Array.Empty<byte>()),
            (4, new byte[] { 0x00 }),
        };
        var table = new MemoryStream();
        var data = new MemoryStream();
        int offset = options.Length * 5 + 1;
        foreach (var (token, bytes) in options)
        {
            int at = offset + (int)data.Length;
            table.Write(new byte[] { token, (byte)(at >> 8), (byte)at, (byte)(bytes.Length >> 8), (byte)bytes.Length });
            data.Write(bytes);
        }
        table.WriteByte(0xFF);
        table.Write(data.ToArray());
        return table.ToArray();
    }

    /// <summary>
    /// Any login succeeds: the user name, password and requested database are never read, and the
    /// session always reports the database given at start, unlike SQL Server, which checks the
    /// credentials and switches to the requested database.
    /// </summary>
    void Login(byte[] message, TokenWriter t)
    {
        int packetSize = BitConverter.ToInt32(message, 8);
        if (packetSize >= 512 && packetSize <= 32767) tds.PacketSize = packetSize;
        else if (packetSize > 32767) tds.PacketSize = 32767;
        t.EnvChangeText(1, database, "master");
        t.EnvChangeText(2, "us_english", "");
        t.EnvChange(7, w => { w.Byte(5); w.Bytes(TokenWriter.Collation); w.Byte(0); });
        t.LoginAck();
        t.EnvChangeText(4, tds.PacketSize.ToString(), "4096");
        t.Done(0xFD, 0, 0, 0);
    }

    void Batch(byte[] message, TokenWriter t)
    {
        var r = new PayloadReader(message);
        r.SkipAllHeaders();
        string sql = r.Unicode((message.Length - r.Pos) / 2);
        Execute(sql, new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase), t, rpc: false);
    }

    void Execute(string sql, Dictionary<string, Variable> vars, TokenWriter t, bool rpc)
    {
        var results = Translator.RunBatch(pg, sql, vars, out string error);
        byte token = rpc ? (byte)0xFF : (byte)0xFD;
        foreach (var result in results)
        {
            if (result.Set != null) t.ResultSet(result.Set);
            t.Done(token, 0x01 | (result.HasCount ? 0x10 : 0), result.Set != null ? 0xC1 : 0, result.Count);
        }
        if (error != null) t.Error(error);
        int status = error != null ? 0x02 : 0;
        if (rpc)
        {
            t.ReturnStatus(0);
            t.Done(0xFE, status, 0xE0, 0);
        }
        else t.Done(0xFD, status, 0, 0);
    }

    void Rpc(byte[] message, TokenWriter t)
    {
        var r = new PayloadReader(message);
        r.SkipAllHeaders();
        int nameLength = r.UShort();
        bool executeSql = nameLength == 0xFFFF ? r.UShort() == 10
            : r.Unicode(nameLength).Equals("sp_executesql", StringComparison.OrdinalIgnoreCase);
        r.UShort(); // option flags
        string sql = null;
        var vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
        int index = 0;
        try
        {
            while (!r.End)
            {
                string name = r.BVarChar();
                r.Byte(); // status flags
                object value = ReadParameter(r);
                // The second parameter, the @params declaration text, is skipped, so each value
                // keeps the type it was sent with, unlike SQL Server, which converts it to the
                // declared parameter type.
                if (index == 0 && (name == "" || name.Equals("@stmt", StringComparison.OrdinalIgnoreCase))) sql = value as string;
                else if (index == 1 && (name == "" || name.Equals("@params", StringComparison.OrdinalIgnoreCase))) { }
                else vars[name.StartsWith('@') ? name : "@" + name] = new Variable { Value = value };
                index++;
            }
        }
        catch (Exception e) when (e is NotSupportedException or ArgumentException)
        {
            t.Error("Cannot read RPC parameters: " + e.Message);
            t.ReturnStatus(0); t.Done(0xFE, 0x02, 0xE0, 0);
            return;
        }
        // Any RPC other than sp_executesql, including a call to a stored procedure, is answered
        // with an error, unlike SQL Server, which runs the named procedure.
        if (!executeSql || sql == null)
        {
            t.Error("Only sp_executesql is supported by this stand-in.");
            t.ReturnStatus(0); t.Done(0xFE, 0x02, 0xE0, 0);
            return;
        }
        Execute(sql, vars, t, rpc: true);
    }

    static object ReadParameter(PayloadReader r)
    {
        byte type = r.Byte();
        switch (type)
        {
            case 0xE7 or 0xEF or 0xA7 or 0xAF:
            {
                int max = r.UShort();
                r.Bytes(5);
                bool unicode = type is 0xE7 or 0xEF;
                byte[] data = max == 0xFFFF ? Plp(r) : ReadShortLen(r);
                return data == null ? null : unicode ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
            }
            case 0x63 or 0x23:
            {
                r.Int(); r.Bytes(5);
                int len = r.Int();
                if (len == -1) return null;
                var data = r.Bytes(len);
                return type == 0x63 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
            }
            case 0x30: return r.Byte();
            case 0x34: return (short)r.UShort();
            case 0x38: return r.Int();
            case 0x7F: return r.Long();
            case 0x26 or 0x6D or 0x68 or 0x6F:
            {
                r.Byte();
                int len = r.Byte();
                if (len == 0) return null;
                return (type, len) switch
                {
                    (0x26, 1) => r.Byte(),
                    (0x26, 2) => (short)r.UShort(),
                    (0x26, 4) => r.Int(),
                    (0x26, 8) => r.Long(),
                    (0x6D, 4) => BitConverter.ToSingle(r.Bytes(4)),
                    (0x6D, 8) => BitConverter.ToDouble(r.Bytes(8)),
                    (0x68, _) => r.Byte() != 0,
                    (0x6F, 4) => new DateTime(1900, 1, 1).AddDays(r.UShort()).AddMinutes(r.UShort()),
                    (0x6F, 8) => new DateTime(1900, 1, 1).AddDays(r.Int()).AddTicks((long)Math.Round(r.UInt() * (TimeSpan.TicksPerSecond / 300.0))),
                    _ => throw new NotSupportedException($"type 0x{type:X2} length {len}"),
                };
            }
            case 0x6A or 0x6C:
            {
                r.Byte(); r.Byte();
                int scale = r.Byte();
                int len = r.Byte();
                if (len == 0) return null;
                bool positive = r.Byte() == 1;
                var magnitude = new BigInteger(r.Bytes(len - 1), isUnsigned: true);
                var text = magnitude.ToString().PadLeft(scale + 1, '0');
                if (scale > 0) text = text[..^scale] + "." + text[^scale..];
                var d = decimal.Parse(text, System.Globalization.CultureInfo.InvariantCulture);
                return positive ? d : -d;
            }
            // A parameter type not handled above ends the whole call with an error, unlike SQL
            // Server, which accepts every TDS data type as a parameter.
            default:
                throw new NotSupportedException($"parameter type 0x{type:X2}");
        }
    }

    static byte[] ReadShortLen(PayloadReader r)
    {
        int len = r.UShort();
        return len == 0xFFFF ? null : r.Bytes(len);
    }

    static byte[] Plp(PayloadReader r)
    {
        ulong total = r.ULong();
        if (total == ulong.MaxValue) return null;
        var data = new MemoryStream();
        while (true)
        {
            int chunk = r.Int();
            if (chunk == 0) return data.ToArray();
            data.Write(r.Bytes(chunk));
        }
    }

    // ----- transactions -----

    void Pg(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, pg);
        cmd.ExecuteNonQuery();
    }

    void Rollback()
    {
        try { Pg("ROLLBACK"); } catch (NpgsqlException) { }
        inTransaction = false;
    }

    static readonly string[] Isolation = { "", " ISOLATION LEVEL READ UNCOMMITTED", " ISOLATION LEVEL READ COMMITTED",
        " ISOLATION LEVEL REPEATABLE READ", " ISOLATION LEVEL SERIALIZABLE", " ISOLATION LEVEL REPEATABLE READ" };

    void Begin(int isolation, TokenWriter t)
    {
        Pg("BEGIN" + (isolation >= 0 && isolation < Isolation.Length ? Isolation[isolation] : ""));
        inTransaction = true;
        long id = ++descriptor;
        t.EnvChange(8, w => { w.Byte(8); w.Bytes(BitConverter.GetBytes(id)); w.Byte(0); });
    }

    void End(bool commit, TokenWriter t)
    {
        if (commit) Pg("COMMIT"); else Rollback();
        inTransaction = false;
        long id = descriptor;
        t.EnvChange((byte)(commit ? 9 : 10), w => { w.Byte(0); w.Byte(8); w.Bytes(BitConverter.GetBytes(id)); });
    }

    void TransactionRequest(byte[] message, TokenWriter t)
    {
        var r = new PayloadReader(message);
        r.SkipAllHeaders();
        int request = r.UShort();
        try
        {
            switch (request)
            {
                case 5:
                    int isolation = r.Byte();
                    Begin(isolation, t);
                    break;
                case 7 or 8:
                    r.Bytes(r.Byte()); // name; its length is given in bytes here
                    bool beginAgain = !r.End && (r.Byte() & 1) != 0;
                    End(request == 7, t);
                    if (beginAgain) Begin(r.End ? 0 : r.Byte(), t);
                    break;
                case 9:
                    break;
                default:
                    t.Error($"Unsupported transaction request {request}");
                    t.Done(0xFD, 0x02, 0, 0);
                    return;
            }
            t.Done(0xFD, 0, 0, 0);
        }
        catch (NpgsqlException e)
        {
            t.Error(e is PostgresException p ? p.MessageText : e.Message);
            t.Done(0xFD, 0x02, 0, 0);
        }
    }
}
