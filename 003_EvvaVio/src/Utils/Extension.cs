using System.Security.Cryptography;
using System.Text;

namespace EvvaVio.Utils
{
    public static class Extension
    {
        /// <summary>
        /// Lowercase hex of the bytes.
        /// </summary>
        public static string ByteArrayToString(byte[] bytes)
        {
            var builder = new StringBuilder(bytes.Length * 2);
            foreach (var b in bytes)
            {
                builder.Append(b.ToString("x2"));
            }

            return builder.ToString();
        }

        /// <summary>
        /// Lowercase hex MD5 of the UTF-8 text.
        /// </summary>
        public static string Md5Hash(string text)
        {
            using (var md5 = MD5.Create())
            {
                return ByteArrayToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text)));
            }
        }
    }
}
