using System;
using System.IO;

namespace Common.Utilities
{
    public class ConfigUtil
    {
        /// <summary>
        /// The text of a file beside the program, given as "/Config/config.json"; "" when it is missing.
        /// </summary>
        public static string readConfigFile(string relativePath)
        {
            var path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, relativePath.TrimStart('/', '\\'));
            return File.Exists(path) ? File.ReadAllText(path) : "";
        }
    }
}
