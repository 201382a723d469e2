// Stand-in for Microsoft SQL Server (see Program.cs): the server side of an integrated log-in. It answers
// the client's NTLM NEGOTIATE (bare, or inside SPNEGO) with a CHALLENGE and reads the user name out of
// the AUTHENTICATE message; like any sign-in stand-in it does not check the response.
using System.Text;

namespace SqlServerStandIn;

public static class Ntlm
{
    static readonly byte[] Signature = Encoding.ASCII.GetBytes("NTLMSSP\0");
    static readonly byte[] NtlmOid = { 0x06, 0x0A, 0x2B, 0x06, 0x01, 0x04, 0x01, 0x82, 0x37, 0x02, 0x02, 0x0A };

    static int Find(byte[] d, int type)
    {
        for (int i = 0; i + 12 <= d.Length; i++)
            if (d.AsSpan(i, 8).SequenceEqual(Signature) && BitConverter.ToInt32(d, i + 8) == type) return i;
        return -1;
    }

    public static byte[] Challenge(byte[] clientToken)
    {
        int neg = Find(clientToken, 1);
        uint flags = neg >= 0 ? BitConverter.ToUInt32(clientToken, neg + 12) : 0xE2088297;
        // Unicode, NTLM, target info, always sign, extended session security, and what the client asked for.
        flags = (flags & 0xE2888235) | 0x00818205;
        var target = Encoding.Unicode.GetBytes("WORKGROUP");
        var host = Encoding.Unicode.GetBytes("LOCALHOST");
        var info = new MemoryStream();
        void Av(int id, byte[] v) { info.Write(BitConverter.GetBytes((ushort)id)); info.Write(BitConverter.GetBytes((ushort)v.Length)); info.Write(v); }
        Av(2, target); Av(1, host); Av(4, target); Av(3, host); Av(7, BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc())); Av(0, Array.Empty<byte>());
        var ti = info.ToArray();
        var m = new MemoryStream();
        m.Write(Signature); m.Write(BitConverter.GetBytes(2));
        int payload = 56;
        m.Write(BitConverter.GetBytes((ushort)target.Length)); m.Write(BitConverter.GetBytes((ushort)target.Length)); m.Write(BitConverter.GetBytes(payload));
        m.Write(BitConverter.GetBytes(flags));
        var challenge = new byte[8]; Random.Shared.NextBytes(challenge); m.Write(challenge);
        m.Write(new byte[8]);
        m.Write(BitConverter.GetBytes((ushort)ti.Length)); m.Write(BitConverter.GetBytes((ushort)ti.Length)); m.Write(BitConverter.GetBytes(payload + target.Length));
        m.Write(new byte[] { 10, 0, 0x61, 0x4A, 0, 0, 0, 15 });
        m.Write(target); m.Write(ti);
        var ntlm = m.ToArray();
        if (clientToken.Length > 0 && clientToken[0] == (byte)'N') return ntlm;
        // SPNEGO NegTokenResp: negState accept-incomplete, supportedMech NTLM, responseToken.
        var seq = Concat(Der(0xA0, Der(0x0A, new byte[] { 1 })), Der(0xA1, NtlmOid), Der(0xA2, Der(0x04, ntlm)));
        return Der(0xA1, Der(0x30, seq));
    }

    public static string UserOf(byte[] d)
    {
        int a = Find(d, 3);
        if (a < 0) return null;
        int len = BitConverter.ToUInt16(d, a + 36), off = BitConverter.ToInt32(d, a + 40);
        return len == 0 ? null : Encoding.Unicode.GetString(d, a + off, len);
    }

    static byte[] Concat(params byte[][] parts) => parts.SelectMany(x => x).ToArray();

    static byte[] Der(byte tag, byte[] content)
    {
        int n = content.Length;
        byte[] len = n < 0x80 ? new[] { (byte)n } : n < 0x100 ? new byte[] { 0x81, (byte)n } : new byte[] { 0x82, (byte)(n >> 8), (byte)n };
        return Concat(new[] { tag }, len, content);
    }
}
