// Stand-in for Microsoft SQL Server: the server half of an integrated (NTLM, plain or inside SPNEGO) login; any credentials are taken.
using System;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    static class Ntlm
    {
        static readonly byte[] Signature = Encoding.ASCII.GetBytes("NTLMSSP\0");
        static readonly byte[] NtlmOid = { 0x06, 0x0A, 0x2B, 0x06, 0x01, 0x04, 0x01, 0x82, 0x37, 0x02, 0x02, 0x0A };

        static int Find(byte[] token)
        {
            for (int i = 0; i + 12 <= token.Length; i++)
            {
                int j = 0;
                while (j < 8 && token[i + j] == Signature[j]) j++;
                if (j == 8) return i;
            }
            return -1;
        }

        public static bool IsNegotiate(byte[] token)
        {
            int at = Find(token);
            return at >= 0 && BitConverter.ToInt32(token, at + 8) == 1;
        }

        /// <summary>A CHALLENGE message for the client's NEGOTIATE, wrapped in an SPNEGO reply when the client wrapped its own.</summary>
        public static byte[] Challenge(byte[] negotiate)
        {
            int at = Find(negotiate);
            uint clientFlags = at + 16 <= negotiate.Length ? BitConverter.ToUInt32(negotiate, at + 12) : 0;
            // unicode, request target, NTLM, always sign, target type domain, extended session security, target info, version, 128, 56
            uint flags = 0x00000001 | 0x00000004 | 0x00000200 | 0x00008000 | 0x00010000 | 0x00080000 | 0x00800000 | 0x02000000 | 0x20000000 | 0x80000000;
            flags |= clientFlags & (0x00000010 | 0x00000020 | 0x40000000);
            byte[] target = Encoding.Unicode.GetBytes("WORKGROUP");
            var info = new MemoryStream();
            var iw = new BinaryWriter(info);
            AvPair(iw, 2, target);
            AvPair(iw, 1, Encoding.Unicode.GetBytes("SQLSTANDIN"));
            AvPair(iw, 4, Encoding.Unicode.GetBytes("workgroup"));
            AvPair(iw, 3, Encoding.Unicode.GetBytes("sqlstandin"));
            AvPair(iw, 7, BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc()));
            AvPair(iw, 0, new byte[0]);
            byte[] targetInfo = info.ToArray();

            var ms = new MemoryStream();
            var w = new BinaryWriter(ms);
            w.Write(Signature); w.Write(2);
            w.Write((ushort)target.Length); w.Write((ushort)target.Length); w.Write(56);
            w.Write(flags);
            var challenge = new byte[8];
            new Random().NextBytes(challenge);
            w.Write(challenge); w.Write(0L);
            w.Write((ushort)targetInfo.Length); w.Write((ushort)targetInfo.Length); w.Write(56 + target.Length);
            w.Write(new byte[] { 6, 1, 0xB1, 0x1D, 0, 0, 0, 15 });
            w.Write(target); w.Write(targetInfo);
            byte[] msg = ms.ToArray();
            if (at == 0) return msg;
            // SPNEGO negTokenResp: accept-incomplete, NTLMSSP mechanism, the challenge as response token.
            byte[] state = Der(0xA0, new byte[] { 0x0A, 0x01, 0x01 });
            byte[] mech = Der(0xA1, NtlmOid);
            byte[] resp = Der(0xA2, Der(0x04, msg));
            return Der(0xA1, Der(0x30, Concat(state, mech, resp)));
        }

        static void AvPair(BinaryWriter w, ushort id, byte[] value) { w.Write(id); w.Write((ushort)value.Length); w.Write(value); }

        static byte[] Der(byte tag, byte[] body)
        {
            byte[] len = body.Length < 128 ? new[] { (byte)body.Length }
                : body.Length < 256 ? new byte[] { 0x81, (byte)body.Length }
                : new byte[] { 0x82, (byte)(body.Length >> 8), (byte)body.Length };
            return Concat(new[] { tag }, len, body);
        }

        static byte[] Concat(params byte[][] parts)
        {
            var ms = new MemoryStream();
            foreach (var p in parts) ms.Write(p, 0, p.Length);
            return ms.ToArray();
        }
    }
}
