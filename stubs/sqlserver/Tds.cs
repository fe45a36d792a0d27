// Stand-in for Microsoft SQL Server, for the tests and the example only; it is not a real server.
// Minimal TDS 7.4 message framing and token writing.
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// Reads and writes TDS messages (packets of up to PacketSize bytes).
sealed class TdsStream
{
    readonly Stream stream;
    public int PacketSize = 4096;
    public ushort Spid = 51;

    public TdsStream(Stream s) { stream = s; }

    /// Reads one whole message; returns null at end of stream. status is the first packet's status byte.
    public byte[] ReadMessage(out byte type, out byte status)
    {
        type = 0; status = 0;
        var body = new MemoryStream();
        var header = new byte[8];
        bool first = true;
        while (true)
        {
            if (!ReadExact(header, 8)) return null;
            if (first) { type = header[0]; status = header[1]; first = false; }
            int length = (header[2] << 8) | header[3];
            var data = new byte[Math.Max(0, length - 8)];
            if (!ReadExact(data, data.Length)) return null;
            body.Write(data);
            if ((header[1] & 0x01) != 0) return body.ToArray();
        }
    }

    bool ReadExact(byte[] buffer, int count)
    {
        int done = 0;
        while (done < count)
        {
            int n = stream.Read(buffer, done, count - done);
            if (n <= 0) return false;
            done += n;
        }
        return true;
    }

    public void WriteMessage(byte type, byte[] payload)
    {
        int chunk = PacketSize - 8, offset = 0;
        byte packetId = 1;
        var output = new MemoryStream();
        do
        {
            int n = Math.Min(chunk, payload.Length - offset);
            bool last = offset + n >= payload.Length;
            int length = n + 8;
            output.Write(new byte[] { type, (byte)(last ? 1 : 0), (byte)(length >> 8), (byte)length,
                (byte)(Spid >> 8), (byte)Spid, packetId++, 0 });
            output.Write(payload, offset, n);
            offset += n;
        } while (offset < payload.Length);
        stream.Write(output.GetBuffer(), 0, (int)output.Length);
        stream.Flush();
    }
}

/// Builds a token stream for a response message.
sealed class TokenWriter
{
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly MemoryStream ms = new();
    readonly BinaryWriter w;

    public TokenWriter() { w = new BinaryWriter(ms, Encoding.Unicode); }
    public byte[] ToArray() => ms.ToArray();

    public void Byte(byte b) => w.Write(b);
    public void UShort(int v) => w.Write((ushort)v);
    public void Int(int v) => w.Write(v);
    public void Bytes(byte[] b) => w.Write(b);
    public void BVarChar(string s) { s ??= ""; if (s.Length > 255) s = s[..255]; w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    static byte[] Build(Action<TokenWriter> body)
    {
        var t = new TokenWriter();
        body(t);
        return t.ToArray();
    }

    public void EnvChange(byte type, Action<TokenWriter> values)
    {
        var data = Build(values);
        Byte(0xE3); UShort(data.Length + 1); Byte(type); Bytes(data);
    }

    public void EnvChangeText(byte type, string newValue, string oldValue) =>
        EnvChange(type, t => { t.BVarChar(newValue); t.BVarChar(oldValue); });

    public void LoginAck()
    {
        var data = Build(t =>
        {
            t.Byte(1);
            t.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            t.BVarChar("Microsoft SQL Server");
            t.Bytes(new byte[] { 0x0C, 0x00, 0x07, 0xD0 });
        });
        Byte(0xAD); UShort(data.Length); Bytes(data);
    }

    public void Done(byte token, int status, int curCmd, long rowCount)
    {
        Byte(token); UShort(status); UShort(curCmd); w.Write(rowCount);
    }

    public void Error(string message, int number = 50000, byte cls = 16)
    {
        var data = Build(t =>
        {
            t.Int(number); t.Byte(1); t.Byte(cls);
            t.USVarChar(message.Length > 4000 ? message[..4000] : message);
            t.BVarChar("standin"); t.BVarChar(""); t.Int(1);
        });
        Byte(0xAA); UShort(data.Length); Bytes(data);
    }

    public void ReturnStatus(int value) { Byte(0x79); Int(value); }

    // ----- result sets -----

    enum Kind { Int2, Int4, Int8, Decimal, Float4, Float8, Bit, DateTime, Text, TextMax }

    public void ResultSet(ResultSet set)
    {
        int n = set.Names.Count;
        var kinds = new Kind[n];
        for (int i = 0; i < n; i++)
        {
            var type = set.Types[i];
            // Any other column type, such as binary data or GUIDs, is sent as text, unlike SQL
            // Server, which sends each type in its own format.
            kinds[i] = type == typeof(short) ? Kind.Int2 : type == typeof(int) ? Kind.Int4 : type == typeof(long) ? Kind.Int8
                : type == typeof(decimal) ? Kind.Decimal : type == typeof(float) ? Kind.Float4 : type == typeof(double) ? Kind.Float8
                : type == typeof(bool) ? Kind.Bit : type == typeof(DateTime) ? Kind.DateTime : Kind.Text;
            // A text column becomes the max type only when some value in this result is longer
            // than 4000 characters, so the same column can be described differently between
            // queries, unlike SQL Server, which describes it by its declared type.
            if (kinds[i] == Kind.Text && set.Rows.Any(r => r[i] is not DBNull && Text(r[i]).Length > 4000)) kinds[i] = Kind.TextMax;
        }
        Byte(0x81); UShort(n);
        for (int i = 0; i < n; i++)
        {
            Int(0); UShort(0x0001);
            switch (kinds[i])
            {
                case Kind.Int2: Byte(0x26); Byte(2); break;
                case Kind.Int4: Byte(0x26); Byte(4); break;
                case Kind.Int8: Byte(0x26); Byte(8); break;
                // Every decimal column is described with the same size and precision and only the
                // scale comes from the data, unlike SQL Server, which reports the column's
                // declared precision.
                case Kind.Decimal: Byte(0x6A); Byte(17); Byte(38); Byte((byte)Math.Min(set.Scales[i], 38)); break;
                case Kind.Float4: Byte(0x6D); Byte(4); break;
                case Kind.Float8: Byte(0x6D); Byte(8); break;
                case Kind.Bit: Byte(0x68); Byte(1); break;
                case Kind.DateTime: Byte(0x6F); Byte(8); break;
                // Text columns are always sent as Unicode with one fixed collation, unlike SQL
                // Server, which sends varchar columns as non-Unicode with their own collation.
                case Kind.Text: Byte(0xE7); UShort(8000); Bytes(Collation); break;
                case Kind.TextMax: Byte(0xE7); UShort(0xFFFF); Bytes(Collation); break;
            }
            BVarChar(set.Names[i]);
        }
        foreach (var row in set.Rows)
        {
            Byte(0xD1);
            for (int i = 0; i < n; i++) Value(kinds[i], row[i], set.Scales[i]);
        }
    }

    static string Text(object v) => v switch
    {
        string s => s,
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff"),
        IFormattable f => f.ToString(null, System.Globalization.CultureInfo.InvariantCulture),
        _ => v.ToString(),
    };

    void Value(Kind kind, object v, int scale)
    {
        bool isNull = v is null or DBNull;
        switch (kind)
        {
            case Kind.Int2: if (isNull) Byte(0); else { Byte(2); w.Write(System.Convert.ToInt16(v)); } break;
            case Kind.Int4: if (isNull) Byte(0); else { Byte(4); w.Write(System.Convert.ToInt32(v)); } break;
            case Kind.Int8: if (isNull) Byte(0); else { Byte(8); w.Write(System.Convert.ToInt64(v)); } break;
            case Kind.Float4: if (isNull) Byte(0); else { Byte(4); w.Write(System.Convert.ToSingle(v)); } break;
            case Kind.Float8: if (isNull) Byte(0); else { Byte(8); w.Write(System.Convert.ToDouble(v)); } break;
            case Kind.Bit: if (isNull) Byte(0); else { Byte(1); Byte((bool)v ? (byte)1 : (byte)0); } break;
            case Kind.Decimal:
                if (isNull) { Byte(0); break; }
                decimal m = (decimal)v;
                var bits = decimal.GetBits(m);
                var mantissa = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
                mantissa *= BigInteger.Pow(10, scale - m.Scale);
                var raw = new byte[16];
                mantissa.TryWriteBytes(raw, out _, isUnsigned: true);
                Byte(17); Byte(m < 0 ? (byte)0 : (byte)1); Bytes(raw);
                break;
            case Kind.DateTime:
                if (isNull) { Byte(0); break; }
                var d = (DateTime)v;
                int days = (int)(d.Date - new DateTime(1900, 1, 1)).TotalDays;
                long ticks = (long)Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                if (ticks >= 300L * 86400) { days++; ticks -= 300L * 86400; }
                Byte(8); Int(days); w.Write((uint)ticks);
                break;
            case Kind.Text:
                if (isNull) { UShort(0xFFFF); break; }
                var tb = Encoding.Unicode.GetBytes(Text(v));
                UShort(tb.Length); Bytes(tb);
                break;
            case Kind.TextMax:
                if (isNull) { w.Write(ulong.MaxValue); break; }
                var pb = Encoding.Unicode.GetBytes(Text(v));
                w.Write((ulong)pb.Length);
                if (pb.Length > 0) { w.Write(pb.Length); Bytes(pb); }
                w.Write(0);
                break;
        }
    }
}

/// Reads request payloads (little-endian).
sealed class PayloadReader
{
    readonly byte[] b;
    public int Pos;
    public PayloadReader(byte[] data, int pos = 0) { b = data; Pos = pos; }
    public bool End => Pos >= b.Length;
    public byte Byte() => b[Pos++];
    public ushort UShort() { var v = BitConverter.ToUInt16(b, Pos); Pos += 2; return v; }
    public int Int() { var v = BitConverter.ToInt32(b, Pos); Pos += 4; return v; }
    public uint UInt() { var v = BitConverter.ToUInt32(b, Pos); Pos += 4; return v; }
    public long Long() { var v = BitConverter.ToInt64(b, Pos); Pos += 8; return v; }
    public ulong ULong() { var v = BitConverter.ToUInt64(b, Pos); Pos += 8; return v; }
    public byte[] Bytes(int n) { var v = b.AsSpan(Pos, n).ToArray(); Pos += n; return v; }
    public string Unicode(int chars) { var s = Encoding.Unicode.GetString(b, Pos, chars * 2); Pos += chars * 2; return s; }
    public string BVarChar() => Unicode(Byte());
    public void SkipAllHeaders() { int total = BitConverter.ToInt32(b, Pos); Pos += total; }
}
