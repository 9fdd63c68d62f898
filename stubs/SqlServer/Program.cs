// Stands in for SQL Server, which can't be had here: a small TDS server on 127.0.0.1:1433 that speaks the
// part of TDS 7.4 that Mono's SqlClient uses (PRELOGIN with no encryption, LOGIN7, SQL batches).
// It does no query work of its own: each batch runs in an in-memory SQLite database loaded at start from
// the script named on the command line, and what SQLite returns goes back as COLMETADATA, ROW and DONE.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Data.Sqlite;

SqliteConnection database = new SqliteConnection("Data Source=:memory:");
database.Open();
using (SqliteCommand script = database.CreateCommand())
{
    script.CommandText = File.ReadAllText(args[0]);
    script.ExecuteNonQuery();
}
TcpListener listener = new TcpListener(IPAddress.Loopback, 1433);
listener.Start();
while (true)
{
    TcpClient client = listener.AcceptTcpClient();
    _ = Task.Run(() => Serve(client));
}

void Serve(TcpClient client)
{
    using NetworkStream stream = client.GetStream();
    try
    {
        while (true)
        {
            (byte type, byte[] message) = ReadMessage(stream);
            if (type == 0x12)
                Send(stream, PreLogin());
            else if (type == 0x10)
                Send(stream, LoginAck());
            else if (type == 0x01)
                lock (database)
                    Send(stream, Batch(message));
        }
    }
    catch (EndOfStreamException)
    {
    }
}

// A message is one packet or more, the last with the end-of-message status bit.
(byte, byte[]) ReadMessage(Stream stream)
{
    MemoryStream message = new MemoryStream();
    byte[] header = new byte[8];
    do
    {
        stream.ReadExactly(header);
        byte[] data = new byte[(header[2] << 8 | header[3]) - 8];
        stream.ReadExactly(data);
        message.Write(data);
    } while ((header[1] & 1) == 0);
    return (header[0], message.ToArray());
}

void Send(Stream stream, byte[] message)
{
    for (int offset = 0; offset == 0 || offset < message.Length; offset += 4088)
    {
        int length = Math.Min(4088, message.Length - offset);
        bool last = offset + length == message.Length;
        stream.Write([0x04, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0x33, 1, 0]);
        stream.Write(message, offset, length);
    }
}

// Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), then their values.
byte[] PreLogin() =>
[
    0x00, 0, 21, 0, 6, 0x01, 0, 27, 0, 1, 0x02, 0, 28, 0, 1, 0x04, 0, 29, 0, 1, 0xFF,
    15, 0, 0x07, 0xD0, 0, 0, 2, 0, 0
];

byte[] LoginAck()
{
    MemoryStream tokens = new MemoryStream();
    BinaryWriter writer = new BinaryWriter(tokens);
    byte[] name = Encoding.Unicode.GetBytes("SqlServer");
    writer.Write((byte)0xAD);
    writer.Write((ushort)(10 + name.Length));
    writer.Write([1, 0x74, 0, 0, 4, (byte)(name.Length / 2)]);
    writer.Write(name);
    writer.Write([15, 0, 0, 0]);
    WriteDone(writer, 0, 0, 0);
    return tokens.ToArray();
}

// The SQL text follows the ALL_HEADERS block, whose first four bytes give its length.
byte[] Batch(byte[] message)
{
    int headers = BitConverter.ToInt32(message, 0);
    using SqliteCommand command = database.CreateCommand();
    command.CommandText = Encoding.Unicode.GetString(message, headers, message.Length - headers);
    using SqliteDataReader reader = command.ExecuteReader();
    List<object[]> rows = new List<object[]>();
    while (reader.Read())
    {
        object[] row = new object[reader.FieldCount];
        reader.GetValues(row);
        rows.Add(row);
    }
    MemoryStream tokens = new MemoryStream();
    BinaryWriter writer = new BinaryWriter(tokens);
    if (reader.FieldCount > 0)
    {
        // A column is bigint where its first value is SQLite's INTEGER, else nvarchar.
        Type[] types = new Type[reader.FieldCount];
        writer.Write((byte)0x81);
        writer.Write((ushort)types.Length);
        for (int i = 0; i < types.Length; i++)
        {
            types[i] = rows.Find(row => row[i] is not DBNull)?[i].GetType();
            writer.Write(0u);
            writer.Write((ushort)1);
            if (types[i] == typeof(long))
                writer.Write([0x26, 8]);
            else
                writer.Write([0xE7, 0x40, 0x1F, 0x09, 0x04, 0xD0, 0x00, 0x34]);
            writer.Write((byte)reader.GetName(i).Length);
            writer.Write(Encoding.Unicode.GetBytes(reader.GetName(i)));
        }
        foreach (object[] row in rows)
        {
            writer.Write((byte)0xD1);
            for (int i = 0; i < types.Length; i++)
            {
                if (types[i] == typeof(long))
                {
                    writer.Write((byte)(row[i] is DBNull ? 0 : 8));
                    if (row[i] is long integer)
                        writer.Write(integer);
                }
                else if (row[i] is DBNull)
                    writer.Write((ushort)0xFFFF);
                else
                {
                    byte[] text = Encoding.Unicode.GetBytes(row[i].ToString());
                    writer.Write((ushort)text.Length);
                    writer.Write(text);
                }
            }
        }
    }
    WriteDone(writer, 0x10, 0xC1, rows.Count);
    return tokens.ToArray();
}

void WriteDone(BinaryWriter writer, ushort status, ushort command, long count)
{
    writer.Write((byte)0xFD);
    writer.Write(status);
    writer.Write(command);
    writer.Write(count);
}
