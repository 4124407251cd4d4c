/*
 * UpdatingObj pairs an UpdateCode string with a version and a root URL, and UpdateCode lists the
 * four codes, "0" to "3".
 */
using System;

namespace Common.Model
{
    public class UpdatingObj
    {
        public string UpdateCode { get; set; }
        public string Version { get; set; }
        public string RootUpdateURL { get; set; }

        public UpdatingObj() { }
    }
    public class UpdateCode
    {
        /// <summary>
        /// Being const, these values are copied into each assembly that uses them, so changing one
        /// requires rebuilding those assemblies.
        /// </summary>
        public const string SERVERMANAGER = "0";
        public const string OPT = "1";
        public const string QRSALE = "2";
        public const string PRINTER = "3";

        public UpdateCode() { }
    }
}
