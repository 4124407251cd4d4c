/*
 * Shared separator characters and string codes, all compile-time constants, so other code compiles
 * their values in directly.
 */
using System;

namespace VALLENEX.Utilities
{
    public static class Constant
    {
        public const Char Underscore = '_';
        public const Char Dash = '-';
        public const Char Slash = '/';
        public const Char Pipe = '|';

        /// <summary>
        /// These codes are strings, so compare them as text, not as numbers.
        /// </summary>
        public const String NHAN_DANG_PTIEN_DUONG_BO = "1";
        public const String PLXID_CANHAN = "1";
        public const String PLXID_DOANHNGHIEP = "2";
    }
}
