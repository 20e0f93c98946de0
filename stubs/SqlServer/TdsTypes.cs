// Stand-in for Microsoft SQL Server: TDS data types, read from RPC parameters and written as COLMETADATA/ROW tokens.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>Reads the values of RPC parameters as the client sends them.</summary>
    class TdsReader
    {
        readonly byte[] m;
        public int Pos;
        public TdsReader(byte[] m, int pos) { this.m = m; Pos = pos; }

        public byte U8() { return m[Pos++]; }
        public int U16() { int v = BitConverter.ToUInt16(m, Pos); Pos += 2; return v; }
        public int I32() { int v = BitConverter.ToInt32(m, Pos); Pos += 4; return v; }
        public long I64() { long v = BitConverter.ToInt64(m, Pos); Pos += 8; return v; }
        public byte[] Bytes(int n) { var b = new byte[n]; Buffer.BlockCopy(m, Pos, b, 0, n); Pos += n; return b; }
        public string UcS2(int chars) { string s = Encoding.Unicode.GetString(m, Pos, chars * 2); Pos += chars * 2; return s; }

        /// <summary>TYPE_INFO followed by the value; strings come back as string, binaries as byte[], NULL as DBNull.</summary>
        public object TypedValue()
        {
            byte type = U8();
            switch (type)
            {
                case 0x1F: return DBNull.Value;
                case 0x30: return (long)U8();
                case 0x32: return (long)U8();
                case 0x34: return (long)(short)U16();
                case 0x38: return (long)I32();
                case 0x7F: return I64();
                case 0x3E: { double d = BitConverter.ToDouble(m, Pos); Pos += 8; return d; }
                case 0x3B: { double d = BitConverter.ToSingle(m, Pos); Pos += 4; return d; }
                case 0x3D: return DateTimeValue(8);
                case 0x3A: return DateTimeValue(4);
            }
            switch (type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x24:
                    {
                        U8(); // max length
                        int len = U8();
                        if (len == 0) return DBNull.Value;
                        return FixedValue(type, len);
                    }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                    {
                        int max = U16();
                        bool text = type != 0xA5 && type != 0xAD;
                        if (text) Pos += 5;
                        byte[] data = max == 0xFFFF ? Plp() : ShortData();
                        if (data == null) return DBNull.Value;
                        if (!text) return data;
                        return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.Default.GetString(data);
                    }
                case 0x22: case 0x23: case 0x63:
                    {
                        I32();
                        if (type != 0x22) Pos += 5;
                        int len = I32();
                        byte[] data = len == -1 ? null : Bytes(len);
                        if (data == null) return DBNull.Value;
                        return type == 0x22 ? (object)data : type == 0x23 ? Encoding.Default.GetString(data) : Encoding.Unicode.GetString(data);
                    }
            }
            throw new NotSupportedException("TDS type 0x" + type.ToString("X2"));
        }

        byte[] ShortData() { int len = U16(); return len == 0xFFFF ? null : Bytes(len); }

        byte[] Plp()
        {
            long total = I64();
            if (total == -1) return null;
            var ms = new MemoryStream();
            for (int n; (n = I32()) != 0;) ms.Write(Bytes(n), 0, n);
            return ms.ToArray();
        }

        object FixedValue(byte type, int len)
        {
            switch (type)
            {
                case 0x26: return len == 1 ? m[Pos++] : len == 2 ? (short)U16() : len == 4 ? (long)I32() : I64();
                case 0x68: return (long)U8();
                case 0x6D: { double d = len == 4 ? BitConverter.ToSingle(m, Pos) : BitConverter.ToDouble(m, Pos); Pos += len; return d; }
                case 0x6F: return DateTimeValue(len);
                default: return new Guid(Bytes(16)).ToString().ToUpperInvariant();
            }
        }

        object DateTimeValue(int len)
        {
            if (len == 4) { int d4 = U16(), min = U16(); return Sqlite.Date(new DateTime(1900, 1, 1).AddDays(d4).AddMinutes(min)); }
            int days = I32(); uint ticks = (uint)I32();
            return Sqlite.Date(new DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0)));
        }
    }

    /// <summary>Writes a result set: the column types follow the declared SQLite types, else the values.</summary>
    class ResultWriter
    {
        enum T { Int, BigInt, Bit, Float, DateTime, NVarChar, VarBinary }
        readonly BinaryWriter w;
        readonly bool tds72;
        public ResultWriter(BinaryWriter w, bool tds72) { this.w = w; this.tds72 = tds72; }

        static T Kind(string declared, IEnumerable<object[]> rows, int col, out bool max)
        {
            string d = (declared ?? "").ToLowerInvariant();
            T t;
            if (d.Contains("bigint")) t = T.BigInt;
            else if (d.Contains("int")) t = T.Int;
            else if (d == "bit") t = T.Bit;
            else if (d.Contains("date") || d.Contains("time")) t = T.DateTime;
            else if (d.Contains("float") || d.Contains("real") || d.Contains("double") || d.Contains("decimal") || d.Contains("numeric") || d.Contains("money")) t = T.Float;
            else if (d.Contains("binary") || d.Contains("image") || d.Contains("blob")) t = T.VarBinary;
            else if (d.Contains("char") || d.Contains("text")) t = T.NVarChar;
            else
            {
                t = T.NVarChar;
                foreach (var r in rows)
                {
                    object v = r[col];
                    if (v is DBNull || v == null) continue;
                    if (v is long || v is int || v is short || v is byte) t = T.Int;
                    else if (v is double || v is float || v is decimal) t = T.Float;
                    else if (v is byte[]) t = T.VarBinary;
                    else if (v is DateTime) t = T.DateTime;
                    else if (v is bool) t = T.Bit;
                    break;
                }
            }
            max = false;
            foreach (var r in rows)
            {
                object v = r[col];
                if (v is DBNull || v == null) continue;
                if (t == T.Int && !(v is bool) && Convert.ToInt64(v, CultureInfo.InvariantCulture) is long l && (l > int.MaxValue || l < int.MinValue)) t = T.BigInt;
                if (t == T.NVarChar && Convert.ToString(v, CultureInfo.InvariantCulture).Length > 4000) max = true;
                if (t == T.VarBinary && v is byte[] b && b.Length > 8000) max = true;
            }
            return t;
        }

        public void Write(StatementResult res)
        {
            int n = res.Names.Length;
            var kinds = new T[n];
            var maxes = new bool[n];
            w.Write((byte)0x81); w.Write((ushort)n);
            for (int i = 0; i < n; i++)
            {
                kinds[i] = Kind(res.DeclaredTypes[i], res.Rows, i, out maxes[i]);
                if (tds72) w.Write(0); else w.Write((short)0);
                w.Write((ushort)0x0009); // nullable, updateable unknown
                switch (kinds[i])
                {
                    case T.Int: w.Write((byte)0x26); w.Write((byte)4); break;
                    case T.BigInt: w.Write((byte)0x26); w.Write((byte)8); break;
                    case T.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                    case T.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                    case T.DateTime: w.Write((byte)0x6F); w.Write((byte)8); break;
                    case T.NVarChar: w.Write((byte)0xE7); w.Write((ushort)(maxes[i] ? 0xFFFF : 8000)); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); break;
                    case T.VarBinary: w.Write((byte)0xA5); w.Write((ushort)(maxes[i] ? 0xFFFF : 8000)); break;
                }
                string name = res.Names[i] ?? "";
                w.Write((byte)name.Length); w.Write(Encoding.Unicode.GetBytes(name));
            }
            foreach (var row in res.Rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < n; i++) Value(kinds[i], maxes[i], row[i]);
            }
        }

        void Value(T t, bool max, object v)
        {
            var ci = CultureInfo.InvariantCulture;
            bool isNull = v == null || v is DBNull;
            switch (t)
            {
                case T.Int: if (isNull) w.Write((byte)0); else { w.Write((byte)4); w.Write(Convert.ToInt32(v, ci)); } return;
                case T.BigInt: if (isNull) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToInt64(v, ci)); } return;
                case T.Bit: if (isNull) w.Write((byte)0); else { w.Write((byte)1); w.Write((byte)(Convert.ToBoolean(v is string s0 && s0.Length == 1 ? (object)(s0 != "0") : v, ci) ? 1 : 0)); } return;
                case T.Float: if (isNull) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToDouble(v, ci)); } return;
                case T.DateTime:
                    {
                        DateTime d;
                        if (isNull || !Sqlite.TryDate(v, out d)) { w.Write((byte)0); return; }
                        w.Write((byte)8);
                        var since = d - new DateTime(1900, 1, 1);
                        int days = (int)Math.Floor(since.TotalDays);
                        w.Write(days);
                        w.Write((uint)Math.Round((since - TimeSpan.FromDays(days)).TotalMilliseconds * 0.3));
                        return;
                    }
            }
            byte[] data = isNull ? null : t == T.VarBinary ? (v as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(v, ci)))
                : Encoding.Unicode.GetBytes(v is byte[] bb ? Encoding.UTF8.GetString(bb) : v is DateTime dt ? Sqlite.Date(dt) : Convert.ToString(v, ci));
            if (!max)
            {
                if (data == null) w.Write((ushort)0xFFFF); else { w.Write((ushort)data.Length); w.Write(data); }
                return;
            }
            if (data == null) { w.Write(-1L); return; }
            w.Write((long)data.Length);
            if (data.Length > 0) { w.Write(data.Length); w.Write(data); }
            w.Write(0);
        }
    }
}
