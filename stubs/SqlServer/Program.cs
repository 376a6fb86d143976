// Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1:1433, speaks the part of
// TDS 7.4 that Mono's SqlClient uses, and hands every batch and stored procedure call to PostgreSQL
// (the database of the login's name, lower-cased), through Npgsql. Integrated security is checked
// through NegotiateAuthentication (NTLM by gss-ntlmssp); a SQL login is accepted as it is.
// Usage: dotnet SqlServer.dll "Host=localhost;Username=..;Password=.."
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;
using Npgsql;

// Serves each accepted connection on its own thread with one Session. Unlike SQL Server, it offers
// a single fixed prelogin, accepts only the login's first SSPI exchange path, and maps every
// request onto PostgreSQL.
var listener = new TcpListener(IPAddress.Loopback, 1433);
listener.Start();
Console.WriteLine("listening on 127.0.0.1:1433");
while (true)
{
    var client = listener.AcceptTcpClient();
    var session = new Session(client.GetStream(), args[0]);
    new Thread(() => { try { session.Run(); } catch (Exception e) when (e is not EndOfStreamException) { Console.WriteLine(e.Message); } catch (EndOfStreamException) { } finally { session.Close(); client.Close(); } }).Start();
}

class Session(NetworkStream stream, string postgres)
{
    static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34];
    NpgsqlConnection? db;
    MemoryStream buffer = new();
    BinaryWriter w = null!;

    public void Close() => db?.Dispose();

    public void Run()
    {
        Read();
        Begin();
        w.Write([0x00, 0, 21, 0, 6, 0x01, 0, 27, 0, 1, 0x02, 0, 28, 0, 1, 0x04, 0, 29, 0, 1, 0xFF]);
        w.Write([15, 0, 0x07, 0xD0, 0, 0, 0x02, 0, 0]); // version 15.0.2000, no encryption, no instance, no MARS
        Send();
        var (_, login) = Read();
        if (!SignIn(login))
            return;
        var database = Text(login, 68);
        db = new NpgsqlConnection(postgres + ";Database=" + database.ToLowerInvariant());
        Begin();
        try { db.Open(); }
        catch (Exception e) { Error(e); Done(0xFD, 2, 0); Send(); return; }
        w.Write((byte)0xAD); w.Write((ushort)(10 + 2 * "SqlServer".Length));
        w.Write((byte)1); w.Write([0x74, 0, 0, 4]); BVarChar("SqlServer"); w.Write([15, 0, 0x07, 0xD0]);
        w.Write((byte)0xE3); w.Write((ushort)(3 + 2 * database.Length)); w.Write((byte)1); BVarChar(database); BVarChar("");
        w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7); w.Write((byte)5); w.Write(Collation); w.Write((byte)0);
        // The packet size is always reported as 4096, whatever the login asked for, whereas SQL
        // Server grants the client's requested size within its limits.
        w.Write((byte)0xE3); w.Write((ushort)19); w.Write((byte)4); BVarChar("4096"); BVarChar("4096");
        Done(0xFD, 0, 0);
        Send();
        while (true)
        {
            var (type, data) = Read();
            Begin();
            if (type == 1)
                Execute(Encoding.Unicode.GetString(data, Headers(data), data.Length - Headers(data)), [], false);
            else if (type == 3)
                Call(data);
            else
                Done(0xFD, 0x20, 0); // attention: nothing runs in the background, so just acknowledge
            Send();
        }
    }

    // Integrated security: relays the SSPI blobs to NegotiateAuthentication until it completes.
    bool SignIn(byte[] login)
    {
        int offset = U16(login, 78), length = U16(login, 80);
        if (length == 0xFFFF)
            length = BitConverter.ToInt32(login, 90);
        if (length == 0)
            return true;
        using var auth = new NegotiateAuthentication(new NegotiateAuthenticationServerOptions { Package = "Negotiate" });
        var blob = login[offset..(offset + length)];
        while (true)
        {
            var reply = auth.GetOutgoingBlob(blob, out var status);
            Begin();
            if (status == NegotiateAuthenticationStatusCode.Completed)
                return true;
            if (status != NegotiateAuthenticationStatusCode.ContinueNeeded)
            {
                Error(new Exception("Login failed: " + status));
                Done(0xFD, 2, 0);
                Send();
                return false;
            }
            w.Write((byte)0xED); w.Write((ushort)reply!.Length); w.Write(reply);
            Send();
            blob = Read().data;
        }
    }

    // An RPC request: a stored procedure runs as the PostgreSQL function of that name, its
    // parameters passed by name; sp_executesql runs its statement with the parameters after it.
    void Call(byte[] data)
    {
        int pos = Headers(data), length = U16(data, pos);
        string procedure;
        if (length == 0xFFFF)
        {
            // Only procedure ID 10 is recognised. Any other well-known procedure ID becomes the
            // name "procedure N", which then fails as SQL, whereas SQL Server runs the system
            // procedure of that ID.
            procedure = U16(data, pos + 2) == 10 ? "sp_executesql" : "procedure " + U16(data, pos + 2);
            pos += 4;
        }
        else
        {
            procedure = Encoding.Unicode.GetString(data, pos + 2, length * 2);
            pos += 2 + length * 2;
        }
        pos += 2;
        var parameters = new List<NpgsqlParameter>();
        try
        {
            while (pos < data.Length)
            {
                var name = Encoding.Unicode.GetString(data, pos + 1, data[pos] * 2).TrimStart('@');
                pos += 1 + data[pos] * 2;
                parameters.Add(new NpgsqlParameter(name, Value(data, ref pos)));
            }
        }
        catch (Exception e) { Error(e); Done(0xFE, 2, 0); return; }
        if (procedure == "sp_executesql")
            Execute((string)parameters[0].Value!, parameters.Skip(2), true);
        else
            Execute("select * from " + procedure + "(" + string.Join(", ", parameters.Select(p => p.ParameterName + " => @" + p.ParameterName)) + ")", parameters, true);
    }

    // Runs SQL on PostgreSQL and writes its result sets, or its error, as TDS tokens.
    void Execute(string sql, IEnumerable<NpgsqlParameter> parameters, bool rpc)
    {
        try
        {
            using var command = new NpgsqlCommand(sql, db);
            command.Parameters.AddRange(parameters.ToArray());
            using var reader = command.ExecuteReader();
            do
            {
                var columns = Enumerable.Range(0, reader.FieldCount).ToArray();
                if (columns.Length == 0 || columns.All(i => reader.GetDataTypeName(i) == "void"))
                    continue;
                Columns(reader);
                long rows = 0;
                for (; reader.Read(); rows++)
                {
                    w.Write((byte)0xD1);
                    foreach (var i in columns)
                        Field(reader.IsDBNull(i) ? null : reader.GetValue(i), reader.GetFieldType(i));
                }
                Done(rpc ? 0xFF : 0xFD, 0x11, rows);
            } while (reader.NextResult());
            if (rpc)
            {
                w.Write((byte)0x79); w.Write(0);
                Done(0xFE, 0x10, Math.Max(reader.RecordsAffected, 0));
            }
            else
                Done(0xFD, 0x10, Math.Max(reader.RecordsAffected, 0));
        }
        catch (Exception e)
        {
            Error(e);
            Done(rpc ? 0xFE : 0xFD, 2, 0);
        }
    }

    void Columns(NpgsqlDataReader reader)
    {
        w.Write((byte)0x81); w.Write((ushort)reader.FieldCount);
        for (int i = 0; i < reader.FieldCount; i++)
        {
            w.Write(0); w.Write((ushort)1); // user type, nullable
            var type = reader.GetFieldType(i);
            // Only these column types keep their own TDS type. Every other type, such as numeric
            // or floating point, is sent as nvarchar(max) text from ToString, whereas SQL Server
            // sends each column's real type.
            if (type == typeof(int) || type == typeof(short)) w.Write([0x26, 4]);
            else if (type == typeof(long)) w.Write([0x26, 8]);
            else if (type == typeof(bool)) w.Write([0x68, 1]);
            else if (type == typeof(DateTime)) w.Write([0x6F, 8]);
            else { w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); }
            BVarChar(reader.GetName(i));
        }
    }

    void Field(object? value, Type type)
    {
        if (type == typeof(int) || type == typeof(short))
            if (value == null) w.Write((byte)0); else { w.Write((byte)4); w.Write(Convert.ToInt32(value)); }
        else if (type == typeof(long))
            if (value == null) w.Write((byte)0); else { w.Write((byte)8); w.Write((long)value); }
        else if (type == typeof(bool))
            if (value == null) w.Write((byte)0); else { w.Write((byte)1); w.Write((bool)value); }
        else if (type == typeof(DateTime))
        {
            if (value == null) { w.Write((byte)0); return; }
            var time = (DateTime)value;
            w.Write((byte)8); w.Write((time.Date - new DateTime(1900, 1, 1)).Days); w.Write((uint)Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3));
        }
        else if (value == null)
            w.Write(ulong.MaxValue);
        else
        {
            var text = Encoding.Unicode.GetBytes(value.ToString()!);
            w.Write((ulong)text.Length);
            if (text.Length > 0) { w.Write(text.Length); w.Write(text); }
            w.Write(0);
        }
    }

    // A parameter's status byte and value: the types that SqlClient sends for the project's calls.
    static object Value(byte[] data, ref int pos)
    {
        int type = data[pos + 1];
        pos += 2;
        if (type == 0x26 || type == 0x68 || type == 0x6F)
        {
            int size = data[pos + 1];
            pos += 2 + size;
            if (size == 0) return DBNull.Value;
            if (type == 0x68) return data[pos - 1] != 0;
            if (type == 0x6F) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, pos - 8)).AddMilliseconds(BitConverter.ToUInt32(data, pos - 4) / 0.3);
            return size == 8 ? (object)BitConverter.ToInt64(data, pos - 8) : BitConverter.ToInt32(data, pos - 4);
        }
        if (type != 0xE7)
            throw new NotSupportedException("parameter type 0x" + type.ToString("X2") + " is not supported");
        bool max = U16(data, pos) == 0xFFFF;
        pos += 7;
        if (!max)
        {
            int length = U16(data, pos);
            pos += 2;
            if (length == 0xFFFF) return DBNull.Value;
            pos += length;
            return Encoding.Unicode.GetString(data, pos - length, length);
        }
        if (BitConverter.ToUInt64(data, pos) == ulong.MaxValue) { pos += 8; return DBNull.Value; }
        var text = new MemoryStream();
        for (pos += 8; BitConverter.ToInt32(data, pos) > 0; pos += 4 + BitConverter.ToInt32(data, pos))
            text.Write(data, pos + 4, BitConverter.ToInt32(data, pos));
        pos += 4;
        return Encoding.Unicode.GetString(text.ToArray());
    }

    void Error(Exception e)
    {
        var message = e is PostgresException p ? p.MessageText : e.Message;
        w.Write((byte)0xAA); w.Write((ushort)(15 + 2 * message.Length));
        // Every error goes out as number 50000, state 1, class 16, with PostgreSQL's message text.
        // SQL Server instead sends the actual error's own number, state and severity.
        w.Write(50000); w.Write((byte)1); w.Write((byte)16);
        w.Write((ushort)message.Length); w.Write(Encoding.Unicode.GetBytes(message));
        BVarChar(""); BVarChar(""); w.Write(1);
    }

    void Done(int token, int status, long rows)
    {
        w.Write((byte)token); w.Write((ushort)status); w.Write((ushort)0xC1); w.Write(rows);
    }

    void BVarChar(string s)
    {
        w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s));
    }

    static int U16(byte[] data, int pos) => data[pos] | data[pos + 1] << 8;

    static int Headers(byte[] data) => BitConverter.ToInt32(data, 0);

    static string Text(byte[] login, int at) => Encoding.Unicode.GetString(login, U16(login, at), U16(login, at + 2) * 2);

    void Begin()
    {
        buffer = new MemoryStream();
        w = new BinaryWriter(buffer);
    }

    // Sends the buffer as one response message, in packets of at most 4096 bytes.
    void Send()
    {
        var data = buffer.ToArray();
        int offset = 0, id = 1;
        do
        {
            int n = Math.Min(4088, data.Length - offset);
            bool last = offset + n == data.Length;
            stream.Write([4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, (byte)id++, 0]);
            stream.Write(data, offset, n);
            offset += n;
        } while (offset < data.Length);
    }

    // Reads one message, however many packets it takes.
    (int type, byte[] data) Read()
    {
        var message = new MemoryStream();
        var header = new byte[8];
        do
        {
            stream.ReadExactly(header);
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(body);
            message.Write(body);
        } while ((header[1] & 1) == 0);
        return (header[0], message.ToArray());
    }
}
