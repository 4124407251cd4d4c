/*
 * Small JSON and text helpers: read a file, pull values out of a JSON object by key, and encrypt
 * or decrypt strings. The lookup methods return empty values instead of throwing on malformed
 * JSON, and Encrypt and Decrypt must get the same key to round-trip.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Text;

namespace Common.Utilities
{
    public class ReadJson
    {
        /// <summary>
        /// Returns the literal text "File Not Found" for a missing file and null for any other read
        /// error, so callers must check for both.
        /// </summary>
        public static string readFileJson(string jsonPath)
        {
            try
            {
                return File.ReadAllText(jsonPath);
            }
            catch (FileNotFoundException)
            {
                return "File Not Found";
            }
            catch (Exception)
            {
                return null;
            }
        }

        public static string getValueDataByKeyName(string jsonData, string keyName)
        {
            JObject m = null;
            string jsonValues = "";
            try
            {
                m = JObject.Parse(jsonData);
                // Convert.ToString gives raw text for a scalar token and JSON text for a nested
                // object. A missing key yields null, which converts to an empty string.
                jsonValues = Convert.ToString(m[keyName]);
                return jsonValues;
            }
            catch (NullReferenceException)
            {
                // Only these two exception types are caught; any other propagates to the caller.
                return jsonValues;
            }
            catch (JsonReaderException)
            {
                return jsonValues;
            }
        }

        public static List<string> getValueDataByListKeyName(string jsonData, List<string> listKeyName)
        {
            List<string> jsonValues = new List<string>();
            try
            {
                JObject m = JObject.Parse(jsonData);
                foreach (string keyName in listKeyName)
                {
                    // One entry per requested key, in order, with an empty entry for a missing
                    // key. A parse failure returns whatever was added before it, which is an empty
                    // list.
                    jsonValues.Add(Convert.ToString(m[keyName]));
                }
            }
            catch (JsonReaderException)
            {
            }

            return jsonValues;
        }

        public static string Encrypt(string toEncrypt, string key)
        {
            bool useHashing = true;
            byte[] keyArray;
            byte[] toEncryptArray = UTF8Encoding.UTF8.GetBytes(toEncrypt);

            if (useHashing)
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                // The key is hashed to 16 bytes, so keys of any length work and TripleDES runs
                // with a two-part key.
                keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key));
            }
            else
                keyArray = UTF8Encoding.UTF8.GetBytes(key);

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
            tdes.Key = keyArray;
            // Under ECB with PKCS7 padding, equal plaintext blocks give equal ciphertext. Output
            // is the input rounded up to the next multiple of 8 bytes, so 5 bytes become 8 and 8
            // become 16.
            tdes.Mode = CipherMode.ECB;
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateEncryptor();
            byte[] resultArray = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);
            return Convert.ToBase64String(resultArray, 0, resultArray.Length);
        }

        public static string Decrypt(string toDecrypt, string key)
        {
            bool useHashing = true;
            byte[] keyArray;
            // Input that is not Base64 throws FormatException; a wrong key typically surfaces as a
            // CryptographicException from TransformFinalBlock.
            byte[] toDecryptArray = Convert.FromBase64String(toDecrypt);

            if (useHashing)
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key));
            }
            else
                keyArray = UTF8Encoding.UTF8.GetBytes(key);

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
            tdes.Key = keyArray;
            tdes.Mode = CipherMode.ECB;
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateDecryptor();
            byte[] resultArray = cTransform.TransformFinalBlock(toDecryptArray, 0, toDecryptArray.Length);
            return UTF8Encoding.UTF8.GetString(resultArray);
        }
    }
}
