/*
 * Checks a list of 32-bit parameter values, folds them into a CRC-32 that starts from a seed the
 * caller passes in, and stores the values with the CRC in one chosen slot, plus a
 * bitwise-complemented copy. Validate must succeed before SaveToFile or SaveToBuffer, because both
 * read the two arrays it fills. Invalidate, or a Validate that throws, leaves the object
 * unvalidated. Per-value checks go to IParamValidator implementations that return a
 * ValidateResult.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using FileHandling;

namespace Crypter
{
    public class Crypter
    {
        /// <summary>
        /// Holds the values as given, with the CRC in the slot picked at Validate.
        /// </summary>
        private uint[] _stringA;
        /// <summary>
        /// Holds the bitwise complement of each _stringA entry, at the same length.
        /// </summary>
        private uint[] _stringB;

        public uint[] Validate(uint[] values, IParamValidator[] paramValidators, uint preconfigCRC, int crcObjectPos)
        {
            if (values == null || paramValidators == null || values.Length != paramValidators.Length)
                throw new System.ArgumentException();

            // Clearing first means a throw below leaves IsValidated false and drops any earlier
            // result.
            Invalidate();

            uint crc = preconfigCRC;

            for (int i = 0; i < values.Length; i++)
            {
                // The CRC slot is neither validated nor hashed. If crcObjectPos is outside the
                // array, every value is hashed and no slot receives the CRC.
                if (i != crcObjectPos)
                {
                    uint val = values[i];
                    var validator = paramValidators[i];

                    if (validator != null)
                    {
                        var res = validator.ValidateValue(val);
                        if (res != ValidateResult.ok)
                            throw new InvalidValueException(i, val, res);
                    }

                    // Chains the running CRC, so the result depends on the order of the values.
                    crc = crc32_e(val, crc);
                }
            }

            _stringA = new uint[values.Length];
            for (int i = 0; i < values.Length; i++)
            {
                if (i == crcObjectPos)
                    _stringA[i] = crc;
                else
                    _stringA[i] = values[i];
            }

            // Feeds the byte-reversed CRC through one more step and compares the result with the
            // CRC of a zero word from a zero seed. On a mismatch _stringA is already set but
            // _stringB is still null, so IsValidated stays false.
            uint residue = crc32_e(ReverseBytes(crc), crc);
            uint testCRC = crc32_e(0, 0);
            if (residue != testCRC)
                throw new System.InvalidOperationException("Bad CRC plausibility test");

            _stringB = new uint[_stringA.Length];
            for (int i = 0; i < _stringA.Length; i++)
            {
                // Example: 0x00000001 becomes 0xFFFFFFFE.
                _stringB[i] = ~(_stringA[i]);
            }

            return _stringB;
        }

        private static uint ReverseBytes(uint val)
        {
            var bytes = BitConverter.GetBytes(val);
            Array.Reverse(bytes);
            return BitConverter.ToUInt32(bytes, 0);
        }

        public void Invalidate()
        {
            _stringA = null;
            _stringB = null;
        }

        public Boolean IsValidated
        {
            get { return _stringA != null && _stringB != null; }
        }

        public void SaveToFile(string fileName, byte[] prjBuf)
        {
            if (!IsValidated)
                throw new System.InvalidOperationException("Validate must be called before SaveToFile");
            if (_stringA.Length == 0 || _stringB.Length == 0 || _stringA.Length != _stringB.Length)
                throw new System.InvalidOperationException("Invalid string length");

            // Example: three values give a stringSize of 12 and a header value of 24, so the
            // buffer is 28 bytes plus the length of prjBuf.
            int stringSize = _stringA.Length * sizeof(UInt32);
            var stringsLength = stringSize * 2;

            byte[] bytes = new byte[4 + stringsLength + prjBuf.Length];

            // string length
            Buffer.BlockCopy(BitConverter.GetBytes(stringsLength), 0, bytes, 0, 4);

            // strings
            Buffer.BlockCopy(_stringA, 0, bytes, 4, stringSize);
            Buffer.BlockCopy(_stringB, 0, bytes, 4 + stringSize, stringSize);

            Buffer.BlockCopy(prjBuf, 0, bytes, 4 + stringSize * 2, prjBuf.Length);
            FileSystem.WriteCryptedFile(fileName, bytes);
        }

        public uint[] SaveToBuffer()
        {
            if (!IsValidated)
                throw new System.InvalidOperationException("Validate must be called before SaveToBuffer");
            if (_stringA.Length == 0 || _stringB.Length == 0 || _stringA.Length != _stringB.Length)
                throw new System.InvalidOperationException("Invalid string length");

            int arrayLength = _stringA.Length;
            // The first half holds _stringA and the second half holds _stringB.
            uint[] buf = new uint[arrayLength * 2];

            // strings
            _stringA.CopyTo(buf, 0);
            _stringB.CopyTo(buf, arrayLength);

            return buf;
        }

        /// <summary>
        /// Bitwise CRC-32 with the reflected polynomial 0xEDB88320. It takes one 32-bit word and
        /// inverts the CRC on entry and exit, so calls can be chained through previousCrc32.
        /// </summary>
        public static uint crc32_e(uint data, uint previousCrc32)
        {
            uint crc = ~previousCrc32;

            byte[] bytes = BitConverter.GetBytes(data);
            for (int j = 0; j < 4; j++)
            {
                // Reads bytes from index 3 down to index 0, which on a little-endian machine feeds
                // the most significant byte first.
                crc ^= bytes[3 - j];
                for (uint i = 0; i < 8; i++)
                {
                    if ((crc & 1) != 0)
                        crc = (crc >> 1) ^ 0xEDB88320;
                    else
                        crc >>= 1;
                }
            }
            return ~crc;
        }

        public Crypter()
        {
        }
    }

    public enum ValidateResult
    {
        ok,
        invalid,
        outOfRange,
        invalidEnumElem,
        mustBeEven,
        mustBeOdd
    }

    /// <summary>
    /// Carries the index, value and failing result of the first value that a validator rejected.
    /// </summary>
    public class InvalidValueException : System.Exception
    {
        public InvalidValueException(int index, uint value, ValidateResult result)
        {
            Index = index;
            Value = value;
            Result = result;

        }

        public int Index { get; }
        public uint Value { get; }
        public ValidateResult Result { get; }
    }

    public interface IParamValidator
    {
        ValidateResult ValidateValue(uint val);
    }
}
