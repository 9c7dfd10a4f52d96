// Stand-in for SQL Server, for runs and tests on a machine without it: a TDS 7.4 server on
// 127.0.0.1 that accepts any login and hands storage and SQL evaluation to SQLite, in the
// database file named on its command line. It speaks only what the service's T-SQL and Mono's
// managed SqlClient use: PRELOGIN without encryption, LOGIN7, SQL batches and sp_executesql.
//
//   dotnet run --project stubs/SqlServer -- DATABASE_FILE [PORT]
using System.Net;
using System.Net.Sockets;
using System.Text;

class Program
{
    static void Main(string[] args)
    {
        var engine = new TSqlEngine(args[0]);
        int port = args.Length > 1 ? int.Parse(args[1]) : 1433;
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1,{port} over {args[0]}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new TdsSession(client, engine).Run()) { IsBackground = true }.Start();
        }
    }
}

/// <summary>One client connection: reads TDS messages and answers each.</summary>
class TdsSession
{
    const byte Reply = 0x04;
    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly TSqlEngine engine;
    int packetSize = 4096;

    public TdsSession(TcpClient client, TSqlEngine engine)
    {
        this.client = client;
        this.engine = engine;
        stream = client.GetStream();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, message) = ReadMessage();
                if (message == null) break;
                switch (type)
                {
                    case 0x12: Send(PreloginReply()); break;
                    case 0x10: Send(LoginReply(message)); break;
                    case 0x01: Send(Batch(message)); break;
                    case 0x03: Send(Rpc(message)); break;
                    case 0x06: Send(Done(0x20, 0, 0)); break;
                    default: Send(Done(0, 0, 0)); break;
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally { client.Close(); }
    }

    (byte, byte[]) ReadMessage()
    {
        var body = new MemoryStream();
        byte type = 0;
        while (true)
        {
            var header = ReadExactly(8);
            if (header == null) return (0, null);
            type = header[0];
            int length = (header[2] << 8) | header[3];
            var payload = ReadExactly(length - 8);
            if (payload == null) return (0, null);
            body.Write(payload);
            // Status bit 0x01 ends the message; the reset-connection bit needs nothing here.
            if ((header[1] & 0x01) != 0) return (type, body.ToArray());
        }
    }

    byte[] ReadExactly(int count)
    {
        var buffer = new byte[count];
        int done = 0;
        while (done < count)
        {
            int read = stream.Read(buffer, done, count - done);
            if (read <= 0) return null;
            done += read;
        }
        return buffer;
    }

    void Send(byte[] message)
    {
        int chunk = packetSize - 8, offset = 0;
        do
        {
            int length = Math.Min(chunk, message.Length - offset);
            bool last = offset + length >= message.Length;
            var packet = new byte[length + 8];
            packet[0] = Reply;
            packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((length + 8) >> 8);
            packet[3] = (byte)(length + 8);
            // Every packet goes out with SPID 0 and packet ID 1. SQL Server puts its session ID in
            // bytes 4 and 5 and counts packet IDs up modulo 256.
            packet[6] = 1;
            Array.Copy(message, offset, packet, 8, length);
            stream.Write(packet);
            offset += length;
        } while (offset < message.Length);
    }

    static byte[] PreloginReply()
    {
        // VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator.
        var options = new (byte token, byte[] data)[]
        {
            (0, new byte[] { 16, 0, 0, 0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }),
            (3, new byte[4]), (4, new byte[] { 0 })
        };
        var w = new MemoryStream();
        int offset = options.Length * 5 + 1;
        foreach (var (token, data) in options)
        {
            w.WriteByte(token);
            w.WriteByte((byte)(offset >> 8)); w.WriteByte((byte)offset);
            w.WriteByte((byte)(data.Length >> 8)); w.WriteByte((byte)data.Length);
            offset += data.Length;
        }
        w.WriteByte(0xFF);
        foreach (var (_, data) in options) w.Write(data);
        return w.ToArray();
    }

    byte[] LoginReply(byte[] login)
    {
        int requested = BitConverter.ToInt32(login, 8);
        if (requested >= 512 && requested <= 32767) packetSize = requested;
        var w = new TdsWriter();
        // The database named in LOGIN7 is ignored and the context is always master. SQL Server
        // switches to the requested database or fails the login.
        w.EnvChange(1, TdsWriter.BVarChar("master"), TdsWriter.BVarChar("master"));
        w.EnvChange(7, TdsWriter.BVarByte(TdsWriter.Collation), new byte[] { 0 });
        w.EnvChange(4, TdsWriter.BVarChar(packetSize.ToString()), TdsWriter.BVarChar("4096"));
        var ack = new MemoryStream();
        ack.WriteByte(1);
        ack.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        ack.Write(TdsWriter.BVarChar("SQL Server stand-in"));
        ack.Write(new byte[] { 16, 0, 0, 0 });
        w.Token(0xAD, ack.ToArray());
        w.Done(0xFD, 0, 0, 0);
        return w.ToArray();
    }

    static byte[] Done(ushort status, ushort command, long rows)
    {
        var w = new TdsWriter();
        w.Done(0xFD, status, command, rows);
        return w.ToArray();
    }

    static int SkipHeaders(byte[] message) => BitConverter.ToInt32(message, 0);

    byte[] Batch(byte[] message)
    {
        int start = SkipHeaders(message);
        string sql = Encoding.Unicode.GetString(message, start, message.Length - start);
        return Execute(sql, new Dictionary<string, object>(), false);
    }

    byte[] Rpc(byte[] message)
    {
        var r = new TdsReader(message, SkipHeaders(message));
        int nameLength = r.UShort();
        if (nameLength == 0xFFFF) r.UShort(); else r.Chars(nameLength);
        r.UShort();
        var values = new List<(string name, object value)>();
        while (!r.End)
        {
            string name = r.Chars(r.Byte());
            r.Byte();
            values.Add((name, r.Value()));
        }
        // sp_executesql: the statement, the declarations, then the named values.
        var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        foreach (var (name, value) in values.Skip(2)) parameters[name] = value;
        // Every RPC is run as sp_executesql: the procedure name or ID is skipped and the first
        // value is taken as the statement. SQL Server runs whichever procedure is named. The
        // status byte of each parameter is read past, so output parameters get no values back.
        return Execute((string)values[0].value, parameters, true);
    }

    byte[] Execute(string sql, Dictionary<string, object> parameters, bool inProc)
    {
        var w = new TdsWriter();
        ushort doneToken = inProc ? (ushort)0xFF : (ushort)0xFD;
        try
        {
            foreach (var result in engine.Execute(sql, parameters))
            {
                if (result.Columns != null) w.Rows(result);
                w.Done((byte)doneToken, 0x01 | 0x10, (ushort)(result.Columns != null ? 0xC1 : 0xC3), result.RowCount);
            }
            if (inProc)
            {
                w.Token(0x79, BitConverter.GetBytes(0), withLength: false);
                w.Done(0xFE, 0, 0xE0, 0);
            }
            else w.Done(0xFD, 0, 0, 0);
        }
        catch (Exception e)
        {
            w.Error(e.Message);
            w.Done(inProc ? (byte)0xFE : (byte)0xFD, 0x02, 0, 0);
        }
        return w.ToArray();
    }
}

/// <summary>Reads RPC parameter values.</summary>
class TdsReader
{
    readonly byte[] data;
    int at;
    public TdsReader(byte[] data, int start) { this.data = data; at = start; }
    public bool End => at >= data.Length;
    public byte Byte() => data[at++];
    public int UShort() { int v = BitConverter.ToUInt16(data, at); at += 2; return v; }
    public byte[] Bytes(int count) { var b = data.AsSpan(at, count).ToArray(); at += count; return b; }
    public string Chars(int count) => Encoding.Unicode.GetString(Bytes(count * 2));

    public object Value()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F:
                {
                    Byte();
                    int length = Byte();
                    return length == 0 ? null : Fixed(type, Bytes(length));
                }
            case 0x30: return Fixed(0x26, Bytes(1));
            case 0x32: return Fixed(0x68, Bytes(1));
            case 0x38: return Fixed(0x26, Bytes(4));
            case 0x7F: return Fixed(0x26, Bytes(8));
            case 0x3E: return Fixed(0x6D, Bytes(8));
            case 0x6A: case 0x6C:
                {
                    Byte(); Byte();
                    int scale = Byte(), length = Byte();
                    if (length == 0) return null;
                    int sign = Byte();
                    var magnitude = new System.Numerics.BigInteger(Bytes(length - 1), isUnsigned: true);
                    return (double)magnitude / Math.Pow(10, scale) * (sign == 1 ? 1 : -1);
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = UShort();
                    bool text = type != 0xA5 && type != 0xAD;
                    if (text) Bytes(5);
                    byte[] raw;
                    if (max == 0xFFFF)
                    {
                        ulong total = BitConverter.ToUInt64(Bytes(8));
                        if (total == ulong.MaxValue) return null;
                        var all = new MemoryStream();
                        int chunk;
                        while ((chunk = BitConverter.ToInt32(Bytes(4))) > 0) all.Write(Bytes(chunk));
                        raw = all.ToArray();
                    }
                    else
                    {
                        int length = UShort();
                        if (length == 0xFFFF) return null;
                        raw = Bytes(length);
                    }
                    if (!text) return raw;
                    return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                }
            default:
                throw new NotSupportedException("parameter type 0x" + type.ToString("X2"));
        }
    }

    static object Fixed(byte type, byte[] b)
    {
        switch (type)
        {
            case 0x68: return b[0] != 0;
            case 0x6D: return b.Length == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
            case 0x6F:
                return b.Length == 4
                    ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                    : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10 / 3.0);
            default:
                return b.Length switch { 1 => b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
        }
    }
}

/// <summary>Writes the tokens of a reply.</summary>
class TdsWriter
{
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly MemoryStream w = new MemoryStream();
    public byte[] ToArray() => w.ToArray();

    public static byte[] BVarChar(string s)
    {
        var b = Encoding.Unicode.GetBytes(s);
        return new[] { (byte)s.Length }.Concat(b).ToArray();
    }

    public static byte[] BVarByte(byte[] b) => new[] { (byte)b.Length }.Concat(b).ToArray();

    public void Token(byte token, byte[] data, bool withLength = true)
    {
        w.WriteByte(token);
        if (withLength) w.Write(BitConverter.GetBytes((ushort)data.Length));
        w.Write(data);
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue) =>
        Token(0xE3, new[] { type }.Concat(newValue).Concat(oldValue).ToArray());

    public void Done(byte token, ushort status, ushort command, long rows)
    {
        w.WriteByte(token);
        w.Write(BitConverter.GetBytes(status));
        w.Write(BitConverter.GetBytes(command));
        w.Write(BitConverter.GetBytes(rows));
    }

    public void Error(string message)
    {
        var e = new MemoryStream();
        e.Write(BitConverter.GetBytes(50000));
        e.WriteByte(1);
        e.WriteByte(16);
        e.Write(BitConverter.GetBytes((ushort)message.Length));
        e.Write(Encoding.Unicode.GetBytes(message));
        e.Write(BVarChar("stand-in"));
        e.Write(BVarChar(""));
        e.Write(BitConverter.GetBytes(1));
        Token(0xAA, e.ToArray());
    }

    public void Rows(QueryResult result)
    {
        w.WriteByte(0x81);
        w.Write(BitConverter.GetBytes((ushort)result.Columns.Count));
        foreach (var c in result.Columns)
        {
            w.Write(BitConverter.GetBytes(0));
            w.Write(BitConverter.GetBytes((ushort)0x0001));
            switch (c.Type)
            {
                case SqlType.TinyInt: w.Write(new byte[] { 0x26, 1 }); break;
                case SqlType.Int: w.Write(new byte[] { 0x26, 4 }); break;
                case SqlType.BigInt: w.Write(new byte[] { 0x26, 8 }); break;
                case SqlType.Bit: w.Write(new byte[] { 0x68, 1 }); break;
                case SqlType.Float: w.Write(new byte[] { 0x6D, 8 }); break;
                case SqlType.DateTime: w.Write(new byte[] { 0x6F, 8 }); break;
                // Every other column type is described as nvarchar(4000), and WriteValue cuts text
                // to 8000 bytes. SQL Server sends an nvarchar(max) value whole.
                default: w.WriteByte(0xE7); w.Write(BitConverter.GetBytes((ushort)8000)); w.Write(Collation); break;
            }
            w.Write(BVarChar(c.Name));
        }
        foreach (var row in result.Rows)
        {
            w.WriteByte(0xD1);
            for (int i = 0; i < row.Length; i++) WriteValue(result.Columns[i].Type, row[i]);
        }
    }

    void WriteValue(SqlType type, object value)
    {
        if (value == null)
        {
            if (type == SqlType.NVarChar) w.Write(BitConverter.GetBytes((ushort)0xFFFF)); else w.WriteByte(0);
            return;
        }
        byte[] b = type switch
        {
            SqlType.TinyInt => new[] { (byte)(long)value },
            SqlType.Int => BitConverter.GetBytes((int)(long)value),
            SqlType.BigInt => BitConverter.GetBytes((long)value),
            SqlType.Bit => new[] { (byte)((long)value != 0 ? 1 : 0) },
            SqlType.Float => BitConverter.GetBytes((double)value),
            SqlType.DateTime => DateTimeBytes((DateTime)value),
            _ => null
        };
        if (b == null)
        {
            var text = Encoding.Unicode.GetBytes((string)value);
            w.Write(BitConverter.GetBytes((ushort)Math.Min(text.Length, 8000)));
            w.Write(text, 0, Math.Min(text.Length, 8000));
            return;
        }
        w.WriteByte((byte)b.Length);
        w.Write(b);
    }

    static byte[] DateTimeBytes(DateTime value)
    {
        var days = (value.Date - new DateTime(1900, 1, 1)).Days;
        var ticks = (uint)Math.Round(value.TimeOfDay.TotalMilliseconds * 0.3);
        return BitConverter.GetBytes(days).Concat(BitConverter.GetBytes(ticks)).ToArray();
    }
}
