using System;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;

namespace BosBase
{
    /// <summary>
    /// The maker's shared utilities. Formats: AyCompress is Base64 of GZip of UTF-8; HashKey is the
    /// SHA-256 of UTF-8 as lower-case hex; TBTEncrypt is AES-256-CBC under the product's key with a
    /// random IV in front, as Base64; TBTDecrypt and StrDec turn it back.
    /// </summary>
    public static class BUtils
    {
        private static readonly byte[] ProductKey = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("BosBase.BUtils.TBT"));

        public static string HashKey(string s)
        {
            using (var sha = SHA256.Create())
            {
                var sb = new StringBuilder();
                foreach (byte b in sha.ComputeHash(Encoding.UTF8.GetBytes(s ?? ""))) sb.Append(b.ToString("x2"));
                return sb.ToString();
            }
        }

        public static string AyCompress(string s)
        {
            using (var output = new MemoryStream())
            {
                using (var gzip = new GZipStream(output, CompressionMode.Compress))
                {
                    byte[] bytes = Encoding.UTF8.GetBytes(s ?? "");
                    gzip.Write(bytes, 0, bytes.Length);
                }
                return Convert.ToBase64String(output.ToArray());
            }
        }

        public static string AyDeCompress(ref string s)
        {
            if (string.IsNullOrEmpty(s)) return "";
            using (var input = new GZipStream(new MemoryStream(Convert.FromBase64String(s)), CompressionMode.Decompress))
            using (var reader = new StreamReader(input, Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }

        public static string TBTEncrypt(string s)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = ProductKey;
                aes.GenerateIV();
                byte[] plain = Encoding.UTF8.GetBytes(s ?? "");
                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                    byte[] result = new byte[aes.IV.Length + cipher.Length];
                    aes.IV.CopyTo(result, 0);
                    cipher.CopyTo(result, aes.IV.Length);
                    return Convert.ToBase64String(result);
                }
            }
        }

        public static string TBTDecrypt(string s)
        {
            if (string.IsNullOrEmpty(s)) return "";
            byte[] data = Convert.FromBase64String(s);
            using (Aes aes = Aes.Create())
            {
                aes.Key = ProductKey;
                byte[] iv = new byte[16];
                Array.Copy(data, iv, 16);
                aes.IV = iv;
                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16));
                }
            }
        }

        public static string StrDec(string s) => TBTDecrypt(s);
    }
}
