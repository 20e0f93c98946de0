// Stand-in for Microsoft SQL Server: the TDS side (prelogin, LOGIN7 with SQL or NTLM/SPNEGO login, SQL batches, RPC calls, result tokens).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    public class TdsServer
    {
        readonly TcpListener listener;
        public int Port { get; private set; }
        public readonly Databases Dbs;

        public TdsServer(int port, string dataDir, string schemaDir)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            Dbs = new Databases(dataDir, schemaDir);
        }

        public void Start()
        {
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client;
                    try { client = listener.AcceptTcpClient(); } catch { return; }
                    new Thread(() => new TdsSession(this, client).Run()) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();
        }

        public void Stop() { listener.Stop(); }
    }

    /// <summary>A result set, or a row count, or an error, that one statement gives.</summary>
    public class StatementResult
    {
        public string[] Names;
        public string[] DeclaredTypes;
        public List<object[]> Rows;
        public int RowCount = -1;
        public string Error;
    }

    class TdsSession
    {
        const byte PktBatch = 1, PktRpc = 3, PktResult = 4, PktAttention = 6, PktTransaction = 14, PktLogin = 16, PktSspi = 17, PktPrelogin = 18;
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        readonly TdsServer server;
        readonly TcpClient client;
        readonly NetworkStream stream;
        int packetSize = 4096;
        bool tds72 = true;
        uint tdsVersion = 0x74000004;
        public readonly SqlSession Sql;
        MemoryStream outBuf = new MemoryStream();
        BinaryWriter w;

        public TdsSession(TdsServer server, TcpClient client)
        {
            this.server = server;
            this.client = client;
            stream = client.GetStream();
            Sql = new SqlSession(server.Dbs);
            w = new BinaryWriter(outBuf, Encoding.Unicode);
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    byte type, status;
                    byte[] msg = ReadMessage(out type, out status);
                    if (msg == null) break;
                    if ((status & 0x18) != 0) Sql.Reset();
                    switch (type)
                    {
                        case PktPrelogin: Prelogin(); break;
                        case PktLogin: Login(msg); break;
                        case PktBatch: Batch(msg); break;
                        case PktRpc: Rpc(msg); break;
                        case PktAttention: Done(0xFD, 0x20, 0, 0); Flush(); break;
                        case PktTransaction: Done(0xFD, 0, 0, 0); Flush(); break;
                        default: Error("unsupported packet type " + type); Done(0xFD, 2, 0, 0); Flush(); break;
                    }
                }
            }
            catch (IOException) { }
            catch (Exception ex) { Console.Error.WriteLine("SqlServer stand-in: " + ex); }
            finally { client.Close(); }
        }

        byte[] ReadMessage(out byte type, out byte status)
        {
            var msg = new MemoryStream();
            type = 0; status = 0;
            while (true)
            {
                byte[] head = ReadExact(8);
                if (head == null) return null;
                type = head[0]; status = (byte)(status | head[1]);
                int len = (head[2] << 8) | head[3];
                byte[] body = ReadExact(len - 8);
                if (body == null) return null;
                msg.Write(body, 0, body.Length);
                if ((head[1] & 1) != 0) return msg.ToArray();
            }
        }

        byte[] ReadExact(int n)
        {
            var buf = new byte[n];
            int off = 0;
            while (off < n)
            {
                int r = stream.Read(buf, off, n - off);
                if (r <= 0) return null;
                off += r;
            }
            return buf;
        }

        void Flush()
        {
            byte[] data = outBuf.ToArray();
            outBuf.SetLength(0);
            int max = packetSize - 8, off = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - off);
                bool last = off + n >= data.Length;
                var pkt = new byte[n + 8];
                pkt[0] = PktResult; pkt[1] = (byte)(last ? 1 : 0);
                pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
                pkt[6] = id++;
                Buffer.BlockCopy(data, off, pkt, 8, n);
                stream.Write(pkt, 0, pkt.Length);
                off += n;
            } while (off < data.Length);
        }

        // ---- prelogin and login ----

        void Prelogin()
        {
            // VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS (off)
            byte[][] opts = { new byte[] { 11, 0, 0x0B, 0xB8, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
            int off = opts.Length * 5 + 1;
            for (int i = 0; i < opts.Length; i++)
            {
                w.Write((byte)i); WriteBE16(off); WriteBE16(opts[i].Length);
                off += opts[i].Length;
            }
            w.Write((byte)0xFF);
            foreach (var o in opts) w.Write(o);
            Flush();
        }

        void Login(byte[] m)
        {
            tdsVersion = Math.Min(BitConverter.ToUInt32(m, 4), 0x74000004u);
            tds72 = tdsVersion >= 0x72000000;
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            string db = LoginString(m, 68);
            Sql.Login = LoginString(m, 40);
            if (Sql.Login == "") Sql.Login = null;
            int sspiOff = BitConverter.ToUInt16(m, 78), sspiLen = BitConverter.ToUInt16(m, 80);
            if ((m[25] & 0x80) != 0 && sspiLen > 0)
            {
                byte[] token = new byte[sspiLen];
                Buffer.BlockCopy(m, sspiOff, token, 0, sspiLen);
                // An NTLM NEGOTIATE (maybe in SPNEGO): answer with a CHALLENGE, then take the AUTHENTICATE as it comes.
                if (Ntlm.IsNegotiate(token))
                {
                    byte[] challenge = Ntlm.Challenge(token);
                    w.Write((byte)0xED); w.Write((ushort)challenge.Length); w.Write(challenge);
                    Flush();
                    byte type, status;
                    if (ReadMessage(out type, out status) == null) return;
                }
            }
            string err = Sql.Use(string.IsNullOrEmpty(db) ? "master" : db);
            if (err != null)
            {
                Error(err, 4060);
                Done(0xFD, 2, 0, 0);
                Flush();
                return;
            }
            EnvChange(1, Sql.Database, "master");
            EnvChange(2, "us_english", "");
            w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7); w.Write((byte)5); w.Write(Collation); w.Write((byte)0);
            EnvChange(4, packetSize.ToString(), "4096");
            string prog = "Microsoft SQL Server";
            w.Write((byte)0xAD); w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
            w.Write((byte)1); WriteBE32(tdsVersion); BVarChar(prog);
            w.Write(new byte[] { 11, 0, 0x0B, 0xB8 });
            Done(0xFD, 0, 0, 0);
            Flush();
        }

        static string LoginString(byte[] m, int at)
        {
            int off = BitConverter.ToUInt16(m, at), len = BitConverter.ToUInt16(m, at + 2);
            return Encoding.Unicode.GetString(m, off, len * 2);
        }

        // ---- requests ----

        int SkipHeaders(byte[] m)
        {
            if (!tds72 || m.Length < 4) return 0;
            int total = BitConverter.ToInt32(m, 0);
            return total >= 4 && total <= m.Length ? total : 0;
        }

        void Batch(byte[] m)
        {
            int off = SkipHeaders(m);
            string sql = Encoding.Unicode.GetString(m, off, m.Length - off);
            string oldDb = Sql.Database;
            var results = Sql.ExecuteBatch(sql, null);
            if (Sql.Database != oldDb) EnvChange(1, Sql.Database, oldDb);
            WriteResults(results, 0xFD);
            if (results.Count == 0) Done(0xFD, 0, 0, 0);
            Flush();
        }

        void Rpc(byte[] m)
        {
            var r = new TdsReader(m, SkipHeaders(m));
            while (r.Pos < m.Length)
            {
                string name;
                int nameLen = r.U16();
                if (nameLen == 0xFFFF)
                {
                    int id = r.U16();
                    name = id == 10 ? "sp_executesql" : "#" + id;
                }
                else name = r.UcS2(nameLen);
                r.U16(); // option flags
                var names = new List<string>();
                var values = new List<object>();
                while (r.Pos < m.Length && m[r.Pos] != 0xFF && m[r.Pos] != 0xFE)
                {
                    names.Add(r.UcS2(r.U8()));
                    r.U8(); // status flags
                    values.Add(r.TypedValue());
                }
                string oldDb = Sql.Database;
                var results = Sql.ExecuteProcedure(name, names, values);
                if (Sql.Database != oldDb) EnvChange(1, Sql.Database, oldDb);
                bool failed = WriteResults(results, 0xFF);
                w.Write((byte)0x79); w.Write(failed ? -6 : 0);
                bool more = r.Pos < m.Length;
                Done(0xFE, (ushort)((failed ? 2 : 0) | (more ? 1 : 0)), 0, 0);
                if (more) r.U8();
            }
            Flush();
        }

        /// <summary>Writes each statement's tokens; the last DONE is final. Returns whether one failed.</summary>
        bool WriteResults(List<StatementResult> results, byte doneToken)
        {
            bool failed = false;
            for (int i = 0; i < results.Count; i++)
            {
                var res = results[i];
                ushort more = (ushort)(i < results.Count - 1 || doneToken == 0xFF ? 1 : 0);
                if (res.Error != null)
                {
                    failed = true;
                    Error(res.Error);
                    Done(doneToken, (ushort)(more | 2), 0, 0);
                }
                else if (res.Names != null)
                {
                    new ResultWriter(w, tds72).Write(res);
                    Done(doneToken, (ushort)(more | 0x10), 0xC1, res.Rows.Count);
                }
                else Done(doneToken, (ushort)(more | (res.RowCount >= 0 ? 0x10 : 0)), 0, Math.Max(0, res.RowCount));
            }
            return failed;
        }

        // ---- tokens ----

        void Done(byte token, ushort status, ushort cmd, long count)
        {
            w.Write(token); w.Write(status); w.Write(cmd);
            if (tds72) w.Write(count); else w.Write((int)count);
        }

        void Error(string text, int number = 50000)
        {
            string srv = "127.0.0.1";
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + text.Length * 2 + 1 + srv.Length * 2 + 1 + (tds72 ? 4 : 2)));
            w.Write(number); w.Write((byte)1); w.Write((byte)16);
            w.Write((ushort)text.Length); w.Write(Encoding.Unicode.GetBytes(text));
            BVarChar(srv); BVarChar("");
            if (tds72) w.Write(1); else w.Write((short)1);
        }

        void EnvChange(byte type, string newValue, string oldValue)
        {
            w.Write((byte)0xE3); w.Write((ushort)(1 + 2 + (newValue.Length + oldValue.Length) * 2));
            w.Write(type); BVarChar(newValue); BVarChar(oldValue);
        }

        void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
        void WriteBE16(int v) { w.Write((byte)(v >> 8)); w.Write((byte)v); }
        void WriteBE32(uint v) { w.Write((byte)(v >> 24)); w.Write((byte)(v >> 16)); w.Write((byte)(v >> 8)); w.Write((byte)v); }
    }
}
