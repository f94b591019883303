using FileHandling;
using System;
using System.Linq;

namespace Decrypter
{
    public class Decrypter
    {
        uint[] _stringA;
        uint[] _stringB;

        public Decrypter()
        {
        }

        public byte[] LoadFromFile (string fileName)
        {
            byte[] bytes = FileSystem.ReadCryptedFile(fileName);

            // The file starts with a four-byte length covering both sequences, followed by
            // sequence A, sequence B, then the payload.
            int stringsLength = BitConverter.ToInt32(bytes, 0);

            int prjBufLength = bytes.Length - 4 - stringsLength;
            byte[] prjBuf = new byte[prjBufLength];

            // Each sequence takes half that byte count; for example 32 gives 16 bytes, or four
            // uint values, per sequence.
            int len = stringsLength / 2;

            _stringA = new uint[len / 4];
            _stringB = new uint[len / 4];

            Buffer.BlockCopy(bytes, 4, _stringA, 0, len);
            Buffer.BlockCopy(bytes, 4 + len, _stringB, 0, len);

            Buffer.BlockCopy(bytes, 4 + len * 2, prjBuf, 0, prjBufLength);

            return prjBuf;
        }

        public void LoadFromBuf(uint[] buf)
        {
            if (buf == null || buf.Length == 0 || buf.Length % 2 == 1) {
                throw new ArgumentException("buf");
            }

            int len = buf.Length / 2;

            _stringA = new uint[len];
            _stringB = new uint[len];

            Array.Copy(buf, 0, _stringA, 0, len);
            Array.Copy(buf, len, _stringB, 0, len);
        }

        public (uint[] stringA, uint[] stringB) Validate(uint preconfigCRC, int crcObjectPos)
        {
            if (_stringA == null || _stringB == null) {
                throw new InvalidOperationException("Load must be called before Validate");
            }

            if (_stringA.Length == 0 || _stringB.Length == 0 || _stringA.Length != _stringB.Length) {
                throw new InvalidOperationException("Invalid StringA and StringB lengths");
            }

            if (crcObjectPos < 0) {
                throw new ArgumentException("crcObjectPos");
            }

            uint crc32 = preconfigCRC;

            for (int i = 0; i < _stringA.Length; i++) {
                // The element at crcObjectPos holds the expected checksum, so it is left out of
                // its own calculation.
                if (i != crcObjectPos) {
                    crc32 = Crypter.Crypter.crc32_e(_stringA[i], crc32);
                }
            }

            uint crcObject = _stringA[crcObjectPos];

            if (crc32 != crcObject) {
                throw new InvalidOperationException("Bad CRC");
            }

            // Sequence B must store the complement of A; an A value of 0x0000FFFF needs 0xFFFF0000
            // in B.
            uint[] invertedB = new uint[_stringB.Length];
            for (int i = 0; i < _stringB.Length; i++) {
                invertedB[i] = ~_stringB[i];
            }

            if (!_stringA.SequenceEqual(invertedB)) {
                throw new InvalidOperationException("StringA and StringB do not match");
            }

            return (_stringA, _stringB);
        }
    }
}
