/*
 * Turns strings into Base64 ciphertext and back with two separate schemes that cannot read each
 * other's output. Encrypt and Decrypt derive a 256-bit key and a 128-bit IV per message with
 * PBKDF2, from the instance password and a random 16-byte salt. That salt is stored as the first
 * 16 bytes of the output, and text is handled as ASCII. EncryptFIPS and DecryptFIPS ignore the
 * password and run AES-CBC with the class's fixed key and IV constants on UTF-16 text.
 * ByteSubArray serves Decrypt alone, pulling the salt back out.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.IO;


namespace MelsaRia.Tools
{
    public class SymetricEncryption
    {
        /// <summary>
        /// Its UTF-8 bytes become the AES IV in both FIPS methods, which needs exactly 16 bytes for
        /// a 128-bit block.
        /// </summary>
        private const string IV = "PLACEHOLDER_IV16";

       /// <summary>
       /// Its UTF-8 bytes become the AES key in both FIPS methods; with KeySize 256 it must yield
       /// exactly 32 bytes.
       /// </summary>
       private const string Key2 = "PLACEHOLDER_KEY_32_CHARACTERS___";

    
        /// <summary>
        /// Used only by Encrypt and Decrypt as the PBKDF2 input; both sides must hold the same
        /// password or decryption fails.
        /// </summary>
        private string Password;

        // Each text gets a random salt, written ahead of its ciphertext; key and IV come from the
        // password and that salt, so equal texts give different ciphertexts.
        public SymetricEncryption(string password)
        {
            Password = password;
        }
        
        public string Encrypt(string plainText)
        {
            string retval = "";
            // ASCII encoding maps any character above 127 to '?', so such characters do not
            // survive a round trip through Decrypt.
            byte[] buffer = new ASCIIEncoding().GetBytes(plainText);
            byte[] salt = new byte[16];
            new RNGCryptoServiceProvider().GetBytes(salt);
            // PBKDF2 runs 10000 iterations; Decrypt repeats it with the salt read back, so the
            // iteration count must match on both sides.
            Rfc2898DeriveBytes kdf = new Rfc2898DeriveBytes(this.Password, salt, 10000);

            // The first 32 derived bytes are the key and the next 16 are the IV; Decrypt must
            // request them in the same order to get the same pair.
            ICryptoTransform encryptor = new RijndaelManaged { Padding = PaddingMode.ANSIX923 }.CreateEncryptor(kdf.GetBytes(32), kdf.GetBytes(16));
            using(MemoryStream stream = new MemoryStream())
            using (CryptoStream stream2 = new CryptoStream(stream, encryptor, CryptoStreamMode.Write))
            {
                // The salt goes straight into the MemoryStream ahead of any ciphertext, so the
                // output is 16 salt bytes followed by the ciphertext. Example: a 5-character text
                // pads to one 16-byte block, giving 32 bytes and 44 Base64 characters.
                stream.Write(salt, 0, salt.Length);
                stream2.Write(buffer, 0, buffer.Length);
                // Writes the padded final block; without it the last block would be missing from
                // the array read next.
                stream2.FlushFinalBlock();
                retval = Convert.ToBase64String(stream.ToArray());
            }

            return retval;
        }

        public string Decrypt(string encryptedText)
        {
            string retval = "";
            try
            {
                byte[] buffer = Convert.FromBase64String(encryptedText);
                // The first 16 bytes are the salt that Encrypt prepended; an input shorter than
                // that throws in ByteSubArray and is rewrapped below.
                Rfc2898DeriveBytes kdf = new Rfc2898DeriveBytes(this.Password, ByteSubArray(buffer, 0, 16), 10000);

                ICryptoTransform decryptor = new RijndaelManaged { Padding = PaddingMode.ANSIX923 }.CreateDecryptor(kdf.GetBytes(32), kdf.GetBytes(16));
                // The stream covers only the bytes after the salt.
                using (MemoryStream stream = new MemoryStream(buffer, 16, buffer.Length - 16))
                using (CryptoStream stream2 = new CryptoStream(stream, decryptor, CryptoStreamMode.Read))
                {
                    // Sized to the whole input, which is always larger than the plaintext it can
                    // hold; count gives the real length.
                    byte[] buffer3 = new byte[buffer.Length];
                    int count = stream2.Read(buffer3, 0, buffer3.Length);
                    retval = new ASCIIEncoding().GetString(buffer3, 0, count);
                }

                return retval; ;
            }
            catch (Exception e)
            {
                // Any failure, including bad Base64 or a wrong password, surfaces as a plain
                // Exception whose message carries the original one; the original is not attached
                // as the inner exception.
                throw new Exception("Unable to decrypt text. " + e.Message);
            }
        }


        /// <summary>
        /// Copies length bytes beginning at start; throws IndexOutOfRangeException if the range
        /// runs past the array.
        /// </summary>
        private byte[] ByteSubArray(byte[] byteArray, int start, int length)
        {
            byte[] bArray = new byte[length];
            for (int i = 0; i < length; i++)
            { 
               
                bArray[i] = byteArray[start + i];
            }
            return bArray;
        }

        #region NEW FIPS Compliant Algorithm


        /// <summary>
        /// Encrypts the text using the critical string Key2
        /// </summary>
        /// <param name="plainText"></param>
        /// <returns></returns>
        public string EncryptFIPS(string plainText)
        {
            try
            {
                if (plainText == null)
                    return null;

                // Key and IV are the same on every call, so equal texts always give equal
                // ciphertexts. Each char becomes two UTF-16 bytes before PKCS7 padding: an
                // 8-character text is 16 bytes, gains a full padding block and encrypts to 32
                // bytes.
                AesCryptoServiceProvider cryptoProvider = new AesCryptoServiceProvider();

                // Set cryptography settings
                cryptoProvider.BlockSize = 128;
                cryptoProvider.KeySize = 256;

                cryptoProvider.IV = Encoding.UTF8.GetBytes(SymetricEncryption.IV);
                cryptoProvider.Key = Encoding.UTF8.GetBytes(SymetricEncryption.Key2);
                cryptoProvider.Mode = System.Security.Cryptography.CipherMode.CBC;
                cryptoProvider.Padding = System.Security.Cryptography.PaddingMode.PKCS7;

                // Convert string to byte array
                byte[] plainBytes = System.Text.Encoding.Unicode.GetBytes(plainText);

                // Create encryptor object
                using (ICryptoTransform cryptoTransform = cryptoProvider.CreateEncryptor())
                {

                    // Convert binary data to Base64 encoded string
                    return Convert.ToBase64String(cryptoTransform.TransformFinalBlock(plainBytes, 0, plainBytes.Length));
                }
            }
            catch (Exception ex)
            {
                // Unlike Decrypt, the wrapped exception keeps the original as InnerException.
                throw new Exception("Error encrypting text", ex);
            }
        }

        public string DecryptFIPS(string encryptedText)
        {
            try
            {
                // Null passes through as null instead of raising.
                if (encryptedText == null)
                    return null;

                AesCryptoServiceProvider cryptoProvider = new AesCryptoServiceProvider();

                // Set cryptography settings
                cryptoProvider.BlockSize = 128;
                cryptoProvider.KeySize = 256;

                cryptoProvider.IV = Encoding.UTF8.GetBytes(SymetricEncryption.IV);
                cryptoProvider.Key = Encoding.UTF8.GetBytes(SymetricEncryption.Key2);
                cryptoProvider.Mode = System.Security.Cryptography.CipherMode.CBC;
                cryptoProvider.Padding = System.Security.Cryptography.PaddingMode.PKCS7;

                // Convert Base64 encoded string to byte array
                byte[] encryptedBytes = Convert.FromBase64String(encryptedText);

                // Create decryptor object
                using (ICryptoTransform cryptoTransform = cryptoProvider.CreateDecryptor())
                {
                    // Throws CryptographicException when the data is not a whole number of blocks
                    // or the padding does not check out, and the catch below wraps it; the bytes
                    // are then read as UTF-16 to match EncryptFIPS.
                    byte[] plainBytes = cryptoTransform.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length);

                    // Convert byte array to string
                    return System.Text.Encoding.Unicode.GetString(plainBytes);
                }

            }
            catch (Exception ex)
            {
                throw new Exception("Error decrypting text", ex);
            }
        }


        #endregion
    }

}
