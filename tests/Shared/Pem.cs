/*
 * Builds PEM texts by hand: KeyPair makes a 1024-bit RSA key, encodes its parameters as DER
 * sequences of integers through Der and Int, then wraps each in Base64 between its PEM header and
 * footer.
 */
using System;
using System.Linq;
using System.Security.Cryptography;

/// <summary>RSA keys for the tests whose services check signatures.</summary>
public static class Pem
{
    /// <summary>A new RSA key pair as PKCS#1 PEM: public, private.</summary>
    public static string[] KeyPair()
    {
        using (var rsa = new RSACryptoServiceProvider(1024))
        {
            RSAParameters p = rsa.ExportParameters(true);
            Func<byte[], string, string> pem = (der, label) => "-----BEGIN " + label + "-----\n" + Convert.ToBase64String(der) + "\n-----END " + label + "-----";
            return new[]
            {
                pem(Der(0x30, Int(p.Modulus), Int(p.Exponent)), "RSA PUBLIC KEY"),
                pem(Der(0x30, Int(new byte[] { 0 }), Int(p.Modulus), Int(p.Exponent), Int(p.D), Int(p.P), Int(p.Q), Int(p.DP), Int(p.DQ), Int(p.InverseQ)), "RSA PRIVATE KEY")
            };
        }
    }

    /// <summary>
    /// A first byte of 0x80 or more would read as negative in DER, so a zero byte goes in front; a
    /// 1024-bit modulus with its top bit set thus takes 129 bytes.
    /// </summary>
    private static byte[] Int(byte[] v) => v[0] >= 0x80 ? Der(0x02, new byte[] { 0 }, v) : Der(0x02, v);

    private static byte[] Der(byte tag, params byte[][] parts)
    {
        byte[] content = parts.SelectMany(b => b).ToArray();
        int n = content.Length;
        // Lengths below 128 take one byte, below 256 take 0x81 and one byte, else 0x82 and two
        // bytes; 129 becomes 81 81.
        byte[] length = n < 0x80 ? new[] { (byte)n } : n < 0x100 ? new byte[] { 0x81, (byte)n } : new byte[] { 0x82, (byte)(n >> 8), (byte)n };
        return new[] { tag }.Concat(length).Concat(content).ToArray();
    }
}
