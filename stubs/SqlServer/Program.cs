// Stand-in for Microsoft SQL Server, which can't be had here. It listens on 127.0.0.1 at the port
// named on its command line and speaks as much TDS as System.Data.SqlClient needs to log in and run
// a batch: PRELOGIN is answered without encryption, LOGIN7 is acknowledged (user and password are
// not checked), and each SQL batch runs on the SQLite file named on the command line. Result rows go
// back as integer, float or nvarchar columns (text of at most 4000 characters); a failed statement
// goes back as an error. SQL files named after the database file run once at the start.
//
//   dotnet SqlServerStub.dll PORT DATABASE-FILE [SQL-FILE...]
using System.Buffers.Binary;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;

// Runs the SQL files once against the SQLite database, then accepts loopback clients forever,
// serving each on its own task with its own SQLite connection and answering each TDS message
// before reading the next.
if (args.Length < 2)
{
    Console.Error.WriteLine("usage: SqlServerStub PORT DATABASE-FILE [SQL-FILE...]");
    return 2;
}

string connectionString = new SqliteConnectionStringBuilder { DataSource = args[1] }.ToString();
foreach (var file in args.Skip(2))
{
    using var connection = new SqliteConnection(connectionString);
    connection.Open();
    using var command = connection.CreateCommand();
    command.CommandText = File.ReadAllText(file);
    command.ExecuteNonQuery();
}

var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
listener.Start();
Console.WriteLine($"Listening on 127.0.0.1:{args[0]}, database {args[1]}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => Tds.Serve(client, connectionString));
}

static class Tds
{
    const byte PreLogin = 0x12, Login7 = 0x10, SqlBatch = 0x01, Attention = 0x06, Reply = 0x04;
    const byte IntN = 0x26, FltN = 0x6D, NVarChar = 0xE7;
    const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttention = 0x20;
    const int PacketSize = 4096;

    public static void Serve(TcpClient client, string connectionString)
    {
        using var _ = client;
        using var database = new SqliteConnection(connectionString);
        database.Open();
        var stream = client.GetStream();
        try
        {
            while (true)
            {
                var (type, message) = Read(stream);
                switch (type)
                {
                    case PreLogin: Send(stream, PreLoginReply()); break;
                    // The login reply holds only LOGINACK and DONE, without the ENVCHANGE tokens
                    // for database, packet size and collation that SQL Server sends.
                    case Login7: Send(stream, LoginReply()); break;
                    case SqlBatch: Send(stream, Run(database, BatchText(message))); break;
                    case Attention: Send(stream, Done(DoneAttention, 0)); break;
                    // Any other type, such as the RPC requests SqlClient sends for parameterized
                    // commands, ends the connection, whereas SQL Server runs them.
                    default: throw new InvalidDataException($"Unsupported TDS packet type {type}");
                }
            }
        }
        catch (Exception e) when (e is EndOfStreamException or IOException) { }
    }

    /// <summary>One message: the packets up to the one whose status marks the end of the message.</summary>
    static (byte, byte[]) Read(Stream stream)
    {
        var message = new MemoryStream();
        var header = new byte[8];
        byte type;
        do
        {
            stream.ReadExactly(header);
            type = header[0];
            var body = new byte[BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8];
            stream.ReadExactly(body);
            message.Write(body);
        } while ((header[1] & 0x01) == 0);
        return (type, message.ToArray());
    }

    static void Send(Stream stream, byte[] message)
    {
        int offset = 0;
        byte packet = 1;
        do
        {
            int length = Math.Min(PacketSize - 8, message.Length - offset);
            var header = new byte[8];
            header[0] = Reply;
            header[1] = (byte)(offset + length == message.Length ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(header.AsSpan(2), (ushort)(length + 8));
            header[6] = packet++;
            stream.Write(header);
            stream.Write(message, offset, length);
            offset += length;
        } while (offset < message.Length);
        stream.Flush();
    }

    /// <summary>Version, encryption not supported, instance accepted, no thread id, no MARS.</summary>
    static byte[] PreLoginReply()
    {
        byte[][] options = { new byte[] { 16, 0, 0, 0, 0, 0 }, new byte[] { 0x02 }, new byte[] { 0x00 }, new byte[0], new byte[] { 0x00 } };
        var reply = new MemoryStream();
        int offset = options.Length * 5 + 1;
        for (byte token = 0; token < options.Length; token++)
        {
            reply.WriteByte(token);
            reply.Write(BigEndian16(offset));
            reply.Write(BigEndian16(options[token].Length));
            offset += options[token].Length;
        }
        reply.WriteByte(0xFF);
        foreach (var option in options) reply.Write(option);
        return reply.ToArray();
    }

    static byte[] LoginReply()
    {
        var ack = new MemoryStream();
        ack.WriteByte(0x01);
        ack.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        WriteBVarChar(ack, "SqlServerStub");
        ack.Write(new byte[] { 16, 0, 0, 0 });
        var reply = new MemoryStream();
        reply.WriteByte(0xAD);
        reply.Write(BitConverter.GetBytes((ushort)ack.Length));
        ack.WriteTo(reply);
        reply.Write(Done(0, 0));
        return reply.ToArray();
    }

    /// <summary>The SQL text after the ALL_HEADERS block.</summary>
    static string BatchText(byte[] message)
    {
        int headers = BinaryPrimitives.ReadInt32LittleEndian(message);
        return Encoding.Unicode.GetString(message, headers, message.Length - headers);
    }

    static byte[] Run(SqliteConnection database, string sql)
    {
        var reply = new MemoryStream();
        try
        {
            using var command = database.CreateCommand();
            command.CommandText = sql;
            using var reader = command.ExecuteReader();
            do
            {
                if (reader.FieldCount == 0) continue;
                var rows = new List<object[]>();
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    rows.Add(row);
                }
                WriteResult(reply, reader, rows);
                reply.Write(Done(DoneMore | DoneCount, rows.Count));
            } while (reader.NextResult());
            reply.Write(Done(DoneCount, Math.Max(reader.RecordsAffected, 0)));
        }
        catch (SqliteException e)
        {
            WriteError(reply, e.Message);
            reply.Write(Done(DoneError, 0));
        }
        return reply.ToArray();
    }

    static void WriteResult(MemoryStream reply, SqliteDataReader reader, List<object[]> rows)
    {
        var kinds = new byte[reader.FieldCount];
        reply.WriteByte(0x81);
        reply.Write(BitConverter.GetBytes((ushort)kinds.Length));
        for (int i = 0; i < kinds.Length; i++)
        {
            var values = rows.Select(r => r[i]).Where(v => v is not DBNull).ToList();
            // Column types come from the returned values, so an empty or all-null column is sent
            // as nvarchar, unlike SQL Server, which uses the declared type.
            kinds[i] = values.Count > 0 && values.All(v => v is long) ? IntN
                : values.Count > 0 && values.All(v => v is long or double) ? FltN : NVarChar;
            reply.Write(new byte[] { 0, 0, 0, 0, 0x01, 0x00, kinds[i] });
            if (kinds[i] == NVarChar) reply.Write(new byte[] { 0x40, 0x1F, 0x09, 0x04, 0xD0, 0x00, 0x34 });
            else reply.WriteByte(8);
            WriteBVarChar(reply, reader.GetName(i));
        }
        foreach (var row in rows)
        {
            reply.WriteByte(0xD1);
            for (int i = 0; i < kinds.Length; i++)
            {
                if (kinds[i] == NVarChar)
                {
                    if (row[i] is DBNull) { reply.Write(new byte[] { 0xFF, 0xFF }); continue; }
                    var text = Encoding.Unicode.GetBytes(Convert.ToString(row[i], System.Globalization.CultureInfo.InvariantCulture));
                    if (text.Length > 8000) throw new SqliteException("Text of more than 4000 characters is not supported", 1);
                    reply.Write(BitConverter.GetBytes((ushort)text.Length));
                    reply.Write(text);
                }
                else if (row[i] is DBNull) reply.WriteByte(0);
                else
                {
                    reply.WriteByte(8);
                    reply.Write(kinds[i] == IntN ? BitConverter.GetBytes((long)row[i]) : BitConverter.GetBytes(Convert.ToDouble(row[i])));
                }
            }
        }
    }

    static void WriteError(MemoryStream reply, string message)
    {
        var error = new MemoryStream();
        // Every error has number 50000, state 1 and severity 16, whereas SQL Server reports the
        // number and severity of the actual error.
        error.Write(BitConverter.GetBytes(50000));
        error.Write(new byte[] { 1, 16 });
        error.Write(BitConverter.GetBytes((ushort)message.Length));
        error.Write(Encoding.Unicode.GetBytes(message));
        WriteBVarChar(error, "SqlServerStub");
        WriteBVarChar(error, "");
        error.Write(BitConverter.GetBytes(1));
        reply.WriteByte(0xAA);
        reply.Write(BitConverter.GetBytes((ushort)error.Length));
        error.WriteTo(reply);
    }

    static byte[] Done(ushort status, long count)
    {
        var done = new byte[13];
        done[0] = 0xFD;
        BinaryPrimitives.WriteUInt16LittleEndian(done.AsSpan(1), status);
        BinaryPrimitives.WriteInt64LittleEndian(done.AsSpan(5), count);
        return done;
    }

    static void WriteBVarChar(Stream stream, string text)
    {
        stream.WriteByte((byte)text.Length);
        stream.Write(Encoding.Unicode.GetBytes(text));
    }

    static byte[] BigEndian16(int value)
    {
        var bytes = new byte[2];
        BinaryPrimitives.WriteUInt16BigEndian(bytes, (ushort)value);
        return bytes;
    }
}
