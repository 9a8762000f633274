// Stand-in for SQL Server (not the real product): a small TDS server on 127.0.0.1:1433 that speaks
// the subset Mono's managed SqlClient uses. PRELOGIN is answered with encryption not supported,
// LOGIN7 with LOGINACK, and RPC calls of stored procedures (by name) with a result set read from
// procedures.json: a row is returned when each of its fields named like a call parameter (without
// @) equals that parameter's value, and each field named like `a<=b` (two call parameters, without
// @) holds true when a is a time no later than b, false otherwise. A call that supplies a parameter
// more than once is refused with an error, as SQL Server does. Column types: BIT, INT, NVARCHAR.
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;

// Accepts TCP clients in an endless loop and gives each one its own TdsSession on a thread-pool
// task, so several sessions run side by side. A session reads whole TDS messages and answers each
// according to its message type. It ends when the client closes the connection or an I/O error
// occurs. The optional first argument names the data file and the optional second argument names
// the port; procedures.json next to the program and port 1433 are used when they are left out.
var dataFile = args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "procedures.json");
var port = args.Length > 1 ? int.Parse(args[1]) : 1433;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, procedures from {dataFile}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => new TdsSession(client, dataFile).Run());
}

class TdsSession(TcpClient client, string dataFile)
{
    const int PacketSize = 4096;
    readonly NetworkStream stream = client.GetStream();

    public void Run()
    {
        try
        {
            using (client)
            {
                while (ReadMessage(out var type, out var payload))
                {
                    switch (type)
                    {
                        case 0x12: Send(Prelogin()); break;
                        // The user name, password and requested database in the login are never
                        // read, so every LOGIN7 is acknowledged, whereas SQL Server checks the
                        // credentials and can refuse the login.
                        case 0x10: Send(LoginAck()); break;
                        case 0x03: Send(Rpc(payload)); break;
                        case 0x06: Send(Done(0xFD, 0x0020, 0)); break;
                        // Any other message type, such as a SQL batch, gets an empty DONE and
                        // nothing is run, whereas SQL Server would execute the batch and return
                        // its results.
                        default: Send(Done(0xFD, 0, 0)); break;
                    }
                }
            }
        }
        catch (Exception e) when (e is IOException or SocketException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
    }

    bool ReadMessage(out byte type, out byte[] payload)
    {
        var message = new MemoryStream();
        type = 0;
        byte status;
        do
        {
            var header = new byte[8];
            if (!ReadExactly(header)) { payload = null; return false; }
            type = header[0];
            status = header[1];
            var body = new byte[((header[2] << 8) | header[3]) - 8];
            if (!ReadExactly(body)) { payload = null; return false; }
            message.Write(body);
        } while ((status & 0x01) == 0);
        payload = message.ToArray();
        return true;
    }

    bool ReadExactly(byte[] buffer)
    {
        for (int read = 0, n; read < buffer.Length; read += n)
            if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0) return false;
        return true;
    }

    void Send(byte[] payload)
    {
        int offset = 0;
        byte id = 1;
        do
        {
            int size = Math.Min(PacketSize - 8, payload.Length - offset);
            bool last = offset + size == payload.Length;
            var packet = new byte[size + 8];
            packet[0] = 0x04;
            packet[1] = (byte)(last ? 0x01 : 0x00);
            packet[2] = (byte)((size + 8) >> 8);
            packet[3] = (byte)(size + 8);
            packet[6] = id++;
            Array.Copy(payload, offset, packet, 8, size);
            stream.Write(packet);
            offset += size;
        } while (offset < payload.Length);
    }

    static byte[] Prelogin()
    {
        // Options: VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator.
        byte[][] values = [[16, 0, 0, 0, 0, 0], [0x02], [0x00], [0, 0, 0, 0], [0x00]];
        var w = new MemoryStream();
        int offset = values.Length * 5 + 1;
        for (int i = 0; i < values.Length; i++)
        {
            w.Write([(byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)values[i].Length]);
            offset += values[i].Length;
        }
        w.WriteByte(0xFF);
        foreach (var v in values) w.Write(v);
        return w.ToArray();
    }

    static byte[] LoginAck()
    {
        var w = new TdsWriter();
        // The database change and the 4096-byte packet size are fixed here whatever the login
        // asked for, whereas SQL Server switches to the requested database and negotiates the
        // packet size from the login.
        w.EnvChange(1, BVarChar("gTicket"), BVarChar("master"));
        w.EnvChange(7, [5, 0x09, 0x04, 0xD0, 0x00, 0x34], [0]);
        w.EnvChange(4, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()));
        var ack = new MemoryStream();
        ack.Write([0x01, 0x74, 0x00, 0x00, 0x04]);
        ack.Write(BVarChar("SQL Server stand-in"));
        ack.Write([16, 0, 0, 0]);
        w.Token(0xAD, ack.ToArray());
        w.Write(Done(0xFD, 0, 0));
        return w.ToArray();
    }

    byte[] Rpc(byte[] payload)
    {
        var r = new TdsReader(payload);
        r.Skip((int)r.UInt32() - 4); // ALL_HEADERS
        string procedure = r.Unicode(r.UInt16());
        r.UInt16(); // option flags
        var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        string duplicate = null;
        while (!r.End)
        {
            string name = r.Unicode(r.Byte());
            r.Byte(); // status flags
            if (!parameters.TryAdd(name.TrimStart('@'), r.TypedValue())) duplicate ??= name;
        }
        var w = new TdsWriter();
        byte[] Refuse(int number, string message)
        {
            w.Error(number, message, procedure);
            w.Write(Done(0xFE, 0x0002, 0));
            return w.ToArray();
        }
        if (duplicate != null) return Refuse(8143, $"Parameter '{duplicate}' was supplied multiple times.");
        using var data = JsonDocument.Parse(File.ReadAllText(dataFile));
        if (!data.RootElement.TryGetProperty(procedure, out var proc))
            return Refuse(2812, $"Could not find stored procedure '{procedure}'.");
        var columns = proc.GetProperty("columns").EnumerateArray()
            .Select(c => (Name: c[0].GetString(), Type: c[1].GetString())).ToList();
        var rows = proc.GetProperty("rows").EnumerateArray().Where(row => row.EnumerateObject()
            .All(f => f.Name.Split("<=") is [var a, var b]
                ? (parameters.GetValueOrDefault(a) is DateTime x && parameters.GetValueOrDefault(b) is DateTime y && x <= y) == f.Value.GetBoolean()
                : !parameters.TryGetValue(f.Name, out var v) || Matches(f.Value, v))).ToList();
        w.ColumnMetadata(columns);
        foreach (var row in rows) w.Row(columns, row);
        w.Write(Done(0xFF, 0x0011, rows.Count));
        w.Token(0x79, null, [0, 0, 0, 0]);
        w.Write(Done(0xFE, 0, 0));
        return w.ToArray();
    }

    static bool Matches(JsonElement field, object value) => field.ValueKind switch
    {
        JsonValueKind.Null => value is null,
        JsonValueKind.True or JsonValueKind.False => value is bool b && b == field.GetBoolean(),
        JsonValueKind.Number => value is not null and not string and not DateTime
            && Convert.ToDecimal(value, CultureInfo.InvariantCulture) == field.GetDecimal(),
        _ => value is not null && string.Equals(Convert.ToString(value, CultureInfo.InvariantCulture),
            field.GetString(), StringComparison.OrdinalIgnoreCase),
    };

    static byte[] Done(byte token, ushort status, long count)
    {
        var w = new MemoryStream();
        w.WriteByte(token);
        w.Write(BitConverter.GetBytes(status));
        w.Write(BitConverter.GetBytes((ushort)0));
        w.Write(BitConverter.GetBytes(count));
        return w.ToArray();
    }

    public static byte[] BVarChar(string s) => [(byte)s.Length, .. Encoding.Unicode.GetBytes(s)];
}

class TdsReader(byte[] data)
{
    int pos;
    public bool End => pos >= data.Length;
    public void Skip(int n) => pos += n;
    public byte Byte() => data[pos++];
    public ushort UInt16() { var v = BitConverter.ToUInt16(data, pos); pos += 2; return v; }
    public uint UInt32() { var v = BitConverter.ToUInt32(data, pos); pos += 4; return v; }
    public string Unicode(int chars) { var s = Encoding.Unicode.GetString(data, pos, chars * 2); pos += chars * 2; return s; }
    byte[] Bytes(int n) { var b = data[pos..(pos + n)]; pos += n; return b; }

    // Reads a parameter's TYPE_INFO and value: INTN, BITN, FLTN, DATETIMN, DECIMALN/NUMERICN,
    // NVARCHAR/NCHAR, VARCHAR/CHAR.
    public object TypedValue()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F:
            {
                Byte(); // max length
                int length = Byte();
                if (length == 0) return null;
                var b = Bytes(length);
                return type switch
                {
                    0x68 => b[0] != 0,
                    0x6D => length == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                    0x6F => length == 4
                        ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10 / 3.0),
                    _ => length switch { 1 => b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => (object)BitConverter.ToInt64(b) },
                };
            }
            case 0x6A: case 0x6C:
            {
                Byte(); Byte(); // max length, precision
                int scale = Byte();
                int length = Byte();
                if (length == 0) return null;
                bool positive = Byte() == 1;
                var magnitude = new System.Numerics.BigInteger(Bytes(length - 1), isUnsigned: true);
                var value = (decimal)magnitude / (decimal)Math.Pow(10, scale);
                return positive ? value : -value;
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
            {
                UInt16(); // max length
                Skip(5); // collation
                int length = UInt16();
                return length == 0xFFFF ? null : (type > 0xB0 ? Encoding.Unicode : Encoding.Latin1).GetString(Bytes(length));
            }
            default:
                // A parameter of any other type ends the session: the exception reaches the
                // general catch in Run, which logs it and drops the connection, whereas SQL Server
                // accepts these types.
                throw new NotSupportedException($"TDS type 0x{type:X2} is not supported by the stand-in");
        }
    }
}

class TdsWriter : MemoryStream
{
    public void Token(byte token, byte[] body, byte[] raw = null)
    {
        WriteByte(token);
        if (body != null) { Write(BitConverter.GetBytes((ushort)body.Length)); Write(body); }
        if (raw != null) Write(raw);
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue) =>
        Token(0xE3, [type, .. newValue, .. oldValue]);

    public void Error(int number, string message, string procedure)
    {
        var b = new MemoryStream();
        b.Write(BitConverter.GetBytes(number));
        b.Write([1, 16]);
        b.Write(BitConverter.GetBytes((ushort)message.Length));
        b.Write(Encoding.Unicode.GetBytes(message));
        b.Write(TdsSession.BVarChar("stand-in"));
        b.Write(TdsSession.BVarChar(procedure));
        b.Write(BitConverter.GetBytes(1));
        Token(0xAA, b.ToArray());
    }

    public void ColumnMetadata(List<(string Name, string Type)> columns)
    {
        WriteByte(0x81);
        Write(BitConverter.GetBytes((ushort)columns.Count));
        foreach (var (name, type) in columns)
        {
            Write([0, 0, 0, 0, 0x01, 0x00]); // user type, flags: nullable
            switch (type)
            {
                case "BIT": Write([0x68, 1]); break;
                case "INT": Write([0x26, 4]); break;
                case "NVARCHAR": Write([0xE7, 0x40, 0x1F, 0x09, 0x04, 0xD0, 0x00, 0x34]); break;
                default: throw new NotSupportedException($"column type {type}");
            }
            Write(TdsSession.BVarChar(name));
        }
    }

    public void Row(List<(string Name, string Type)> columns, JsonElement row)
    {
        WriteByte(0xD1);
        foreach (var (name, type) in columns)
        {
            bool isNull = !row.TryGetProperty(name, out var v) || v.ValueKind == JsonValueKind.Null;
            if (type == "NVARCHAR")
            {
                if (isNull) { Write([0xFF, 0xFF]); continue; }
                var text = Encoding.Unicode.GetBytes(v.ValueKind == JsonValueKind.String ? v.GetString() : v.GetRawText());
                Write(BitConverter.GetBytes((ushort)text.Length));
                Write(text);
                continue;
            }
            if (isNull) { WriteByte(0); continue; }
            switch (type)
            {
                case "BIT": Write([1, (byte)(v.ValueKind == JsonValueKind.True || (v.ValueKind == JsonValueKind.Number && v.GetInt32() != 0) ? 1 : 0)]); break;
                case "INT": WriteByte(4); Write(BitConverter.GetBytes(v.GetInt32())); break;
            }
        }
    }
}
