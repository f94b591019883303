/*
 * Stores a byte array in a file as four parts: the SHA-256 of the plaintext, the AES IV, the
 * plaintext length, and the AES ciphertext. Reading takes the same key and rejects contents whose
 * hash does not match. The overloads without a key argument use s_key.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;

namespace FileHandling
{

    public static class FileSystem
    {
        /// <summary>
        /// 32 bytes, so the overloads without a key use AES-256.
        /// </summary>
        private static readonly byte[] s_key = new byte[]{0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };

        /// <summary>
        /// Scrive buf in un file crittografato, con un hash di buf
        /// </summary>
        public static void WriteCryptedFile(string fileName, byte[] buf, byte[] key)
        {
            // The key must be 16, 24 or 32 bytes long. Other non-empty lengths pass this check but
            // fail when assigned to symAlg.Key.
            if (string.IsNullOrEmpty(fileName) || buf == null || buf.Length == 0 || key == null || key.Length == 0)
                throw new ArgumentException();

            using (var hash = SHA256.Create())
            using (var symAlg = new AesCryptoServiceProvider())
            using (var fileStream = File.Create(fileName))
            {
                var bufHash = hash.ComputeHash(buf, 0, buf.Length);
                fileStream.Write(bufHash, 0, bufHash.Length);

                // Reading IV returns the random IV the provider generates, and CreateEncryptor
                // uses that same IV.
                fileStream.Write(symAlg.IV, 0, symAlg.IV.Length);

                // For example, a 100-byte buf gives 32 hash + 16 IV + 4 length + 112 ciphertext
                // bytes (PKCS7 padding to the next 16-byte block), 164 bytes in total.
                var len = BitConverter.GetBytes(buf.Length);
                fileStream.Write(len, 0, len.Length);

                symAlg.Key = key;
                // Disposing the CryptoStream writes the final padded block before the file is
                // closed.
                using (var cryptoStream = new CryptoStream(fileStream, symAlg.CreateEncryptor(), CryptoStreamMode.Write))
                    cryptoStream.Write(buf, 0, buf.Length);
            }
        }

        public static byte[] ReadCryptedFile(string fileName, byte[] key)
        {
            if (string.IsNullOrEmpty(fileName) || key == null || key.Length == 0)
                throw new ArgumentException();

            byte[] readBuf;
            using (var hash = SHA256.Create())
            using (var symAlg = new AesCryptoServiceProvider())
            using (var fileStream = File.OpenRead(fileName))
            {
                // 256 / 8 = 32 and 128 / 8 = 16 bytes, read in the same order they were written.
                var bufHash = new byte[hash.HashSize / 8];
                ReadAll(fileStream, bufHash);

                var IV = new byte[symAlg.BlockSize / 8];
                ReadAll(fileStream, IV);

                var len = new byte[4];
                ReadAll(fileStream, len);

                // The stored length sizes the buffer, so the padding bytes never reach the caller.
                readBuf = new byte[BitConverter.ToInt32(len, 0)];

                using (var cryptoStream = new CryptoStream(fileStream, symAlg.CreateDecryptor(key, IV), CryptoStreamMode.Read))
                    ReadAll(cryptoStream, readBuf);

                var readBufHash = hash.ComputeHash(readBuf, 0, readBuf.Length);
                // Catches a wrong key or changed contents that decrypt without raising an error.
                if (!bufHash.SequenceEqual(readBufHash))
                    throw new InvalidDataException();
            }
            return readBuf;
        }

        /// <summary>
        /// Fills buf, or stops where the stream ends: one Read may give fewer bytes than asked.
        /// </summary>
        private static void ReadAll(Stream stream, byte[] buf)
        {
            int done = 0, read;
            while (done < buf.Length && (read = stream.Read(buf, done, buf.Length - done)) > 0)
                done += read;
        }

        public static byte[] ReadCryptedFile(string fileName)
        {
            return ReadCryptedFile(fileName, s_key);
        }

        public static void WriteCryptedFile(string fileName, byte[] buf)
        {
            WriteCryptedFile(fileName, buf, s_key);
        }
    }
}
