/*
 * Hashes text or bytes and returns the digest as lowercase hexadecimal. Both GetHash overloads
 * dispatch on HashType to private helpers. Each string helper encodes its text as UTF-16
 * little-endian and passes the bytes to the matching byte helper, which computes the digest and
 * appends two hex digits per byte. The two FIPS types are keyed HMACs with a key fixed in the
 * code, not plain digests. CheckHash rehashes the text and compares the strings.
 */
using System;
using System.Linq;
using System.Text;

namespace MelsaRia.Internal
{
    public class Hash
    {
        #region ENUM

        /// <summary>
        /// SHA256 is 0 and the rest follow in order, so any stored numeric value depends on this
        /// member order.
        /// </summary>
        public enum HashType
        {
            SHA256 = 0,
            SHA384,
            SHA512,
            FIPS_SHA1,
            FIPS_SHA256
        }

        #endregion

        /// <summary>
        /// Return hash base on input buf
        /// </summary>
        /// <param name="buf">Value to be hash</param>
        /// <param name="hshType">Type of hash to use</param>
        public static string GetHash(byte[] buf, HashType hshType)
        {
            string strHash = "";

            switch (hshType)
            {
                case HashType.SHA256:
                    strHash = GetSHA256(buf);
                    break;
                case HashType.SHA384:
                    strHash = GetSHA384(buf);
                    break;
                case HashType.SHA512:
                    strHash = GetSHA512(buf);
                    break;
                case HashType.FIPS_SHA1:
                    strHash = GetFIPS_SHA1(buf);
                    break;
                case HashType.FIPS_SHA256:
                    strHash = GetFIPS_SHA256(buf);
                    break;
                // A value outside the enum, such as one cast from 9, gets this text in place of a
                // hash rather than an exception.
                default:
                    strHash = "Invalid HashType";
                    break;
            }
            return strHash;
        }
        /// <summary>
        /// A string is encoded before hashing. Passing its UTF-8 bytes to the byte overload
        /// therefore gives a different result.
        /// </summary>
        public static string GetHash(string strPlain, HashType hshType)
        {
            string strHash;

            switch (hshType)
            {
                case HashType.SHA256:
                    strHash = GetSHA256(strPlain);
                    break;
                case HashType.SHA384:
                    strHash = GetSHA384(strPlain);
                    break;
                case HashType.SHA512:
                    strHash = GetSHA512(strPlain);
                    break;
                case HashType.FIPS_SHA1:
                    strHash = GetFIPS_SHA1(strPlain);
                    break;
                case HashType.FIPS_SHA256:
                    strHash = GetFIPS_SHA256(strPlain);
                    break;
                default:
                    strHash = "Invalid HashType";
                    break;
            }
            return strHash;
        }

        /// <summary>
        /// Generates a new hash based from strOriginal, compare the hash with strHash 
        /// to validate if it really use for generating strHash
        /// </summary>
        public static bool CheckHash(string strOriginal, string strHash, HashType hshType)
        {
            // The comparison is ordinal and case-sensitive, so a stored hash in uppercase hex
            // never matches the lowercase output.
            return (GetHash(strOriginal, hshType) == strHash);
        }

        #region HELPER METHODS
        private static string GetSHA256(string strPlain)
        {
            // UnicodeEncoding gives two bytes per character and no byte order mark from GetBytes.
            // "ab" therefore hashes four bytes.
            System.Text.UnicodeEncoding uEncoding = new System.Text.UnicodeEncoding();

            byte[] byteHash = uEncoding.GetBytes(strPlain);
            return GetSHA256(byteHash);
        }
        private static string GetSHA256(byte[] buf)
        {
            System.Security.Cryptography.SHA256Managed sha256 =
                new System.Security.Cryptography.SHA256Managed();
            string outStr = "";

            byte[] byteHash = sha256.ComputeHash(buf);
            foreach (byte b in byteHash)
            {
                // Each byte becomes two lowercase hex digits, so 0x0A becomes "0a" and a SHA-256
                // digest becomes 64 characters.
                outStr += String.Format("{0:x2}", b);
            }
            return outStr;
        }

        private static string GetFIPS_SHA256(string strPlain)
        {
            System.Text.UnicodeEncoding uEncoding = new System.Text.UnicodeEncoding();

            byte[] byteHash = uEncoding.GetBytes(strPlain);
            return GetFIPS_SHA256(byteHash);
        }
        private static string GetFIPS_SHA256(byte[] buf)
        {
            // The key is the UTF-8 bytes of a fixed string, so a result can only be reproduced
            // with that same key and never equals a plain SHA-256 of the input. The 32-byte output
            // gives 64 hex characters.
            System.Security.Cryptography.HMACSHA256 HMACsha256 =
                new System.Security.Cryptography.HMACSHA256(
                Encoding.UTF8.GetBytes("HMAC_KEY_PLACEHOLDER"));
            string outStr = "";

            byte[] byteHash = HMACsha256.ComputeHash(buf);
            foreach (byte b in byteHash)
            {
                outStr += String.Format("{0:x2}", b);
            }
            return outStr;
        }

        private static string GetFIPS_SHA1(string strPlain)
        {
            System.Text.UnicodeEncoding uEncoding = new System.Text.UnicodeEncoding();

            byte[] byteHash = uEncoding.GetBytes(strPlain);
            return GetFIPS_SHA1(byteHash);
        }
        /// <summary>
        /// The SHA-1 counterpart of GetFIPS_SHA256: a keyed HMAC-SHA1 with the same key.
        /// </summary>
        private static string GetFIPS_SHA1(byte[] buf)
        {
            System.Security.Cryptography.HMACSHA1 HMACsha1 =
                new System.Security.Cryptography.HMACSHA1(
                Encoding.UTF8.GetBytes("HMAC_KEY_PLACEHOLDER"));
            string outStr = "";

            byte[] byteHash = HMACsha1.ComputeHash(buf);
            foreach (byte b in byteHash)
            {
                // The HMAC output is 20 bytes, so the text is 40 hex characters.
                outStr += String.Format("{0:x2}", b);
            }
            return outStr;
        }

        private static string GetSHA384(string strPlain)
        {
            System.Text.UnicodeEncoding uEncoding = new System.Text.UnicodeEncoding();

            byte[] byteHash = uEncoding.GetBytes(strPlain);
            return GetSHA384(byteHash);
        }
        private static string GetSHA384(byte[] buf)
        {
            System.Security.Cryptography.SHA384Managed sha384 =
                new System.Security.Cryptography.SHA384Managed();
            string outStr = "";

            byte[] byteHash = sha384.ComputeHash(buf);
            foreach (byte b in byteHash)
            {
                // A SHA-384 digest is 48 bytes, so the text is 96 characters.
                outStr += String.Format("{0:x2}", b);
            }
            return outStr;
        }

        private static string GetSHA512(string strPlain)
        {
            System.Text.UnicodeEncoding uEncoding = new System.Text.UnicodeEncoding();

            byte[] byteHash = uEncoding.GetBytes(strPlain);
            return GetSHA512(byteHash);
        }
        private static string GetSHA512(byte[] buf)
        {
            System.Text.UnicodeEncoding uEncoding = new System.Text.UnicodeEncoding();

            System.Security.Cryptography.SHA512Managed sha512 =
                new System.Security.Cryptography.SHA512Managed();

            string outStr = "";

            byte[] byteHash = sha512.ComputeHash(buf);
            foreach (byte b in byteHash)
            {
                // A SHA-512 digest is 64 bytes, giving 128 characters.
                outStr += String.Format("{0:x2}", b);
            }
            return outStr;
        }

        #endregion
    }
}
