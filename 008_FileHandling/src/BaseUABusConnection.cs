/*
 * Implements a request/response protocol over a Stream. Each of the five exchanges builds a packed
 * header struct, appends its payload and sends it. It then reads the 6-byte answer header, checks
 * that the frame counter echoes the one sent, and branches on the answer's frame type. When
 * _useSerial is set, outgoing frames get a leading bus address and a trailing CRC16, and answers
 * are checked the same way, with a running CRC carried through each chunk read and compared
 * against the trailer. Error answers end with a footer whose device code is kept in
 * _lastDeviceErrCode and raised as UABusException. Subclasses fill the connection fields and set
 * _stream before calling Login, and every exchange throws while _stream is null.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using static FileHandling.Utils;

namespace FileHandling
{
    public class BaseUABusConnection
    {
        /// <summary>
        /// Subclasses apply this as the stream's ReadTimeout and WriteTimeout.
        /// </summary>
        protected int _timeout;
        /// <summary>
        /// Both go out in the Login request, and the device must echo the username back unchanged.
        /// </summary>
        protected string _username, _password;
        /// <summary>
        /// _CANAddr is the first byte of every frame. On serial links _UAbusAddr is put in front of
        /// each frame and, unless it equals SERIALADDR_BROADCAST, must match the first byte of
        /// every answer.
        /// </summary>
        protected byte _CANAddr, _UAbusAddr;
        /// <summary>
        /// The only transport. Null means not connected: every exchange checks it first and
        /// IsConnected reads it directly.
        /// </summary>
        protected Stream _stream;
        /// <summary>
        /// Turns on the address prefix, the CRC16 trailer in both directions and a Flush after each
        /// write.
        /// </summary>
        protected bool _useSerial = false;
        private ushort _frameNumber = 0;
        /// <summary>
        /// Holds the code from the most recent error footer. Login inspects it to decide on a
        /// retry.
        /// </summary>
        private UABusErrCode _lastDeviceErrCode;

        /// <summary>
        /// With Pack = 1 this is six bytes on the wire: sub-address, counter, length, frame type.
        /// numBytes counts the bytes from offset NUMBYTES_OFS onward, so a bare header carries 6 -
        /// 4 = 2.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct BaseFrame
        {
            public byte CANSubAdr;
            public UInt16 frameCount;
            public byte numBytes;
            public FrameType frameType;
        };

        /// <summary>
        /// Five bytes that follow an error header: a size byte and the 32-bit device error code.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ErrorFooter
        {
            public byte dataSize;
            public UABusErrCode errorCode;
        };


        /// <summary>
        /// Every request has a matching response and error value. The frameType in the answer
        /// header picks the branch that reads the rest of the answer.
        /// </summary>
        private enum FrameType : ushort
        {
            Login_Req = 0x3001,
            Login_Resp = 0x3010,
            Login_Err = 0x3011,
            Logout_Req = 0x3009,
            Logout_Resp = 0x3090,
            Logout_Err = 0x3091,
            SafeDataWrite_Req = 0x5001,
            SafeDataWrite_Resp = 0x5010,
            SafeDataWrite_Err = 0x5011,
            SafeDataRead_Req = 0x5002,
            SafeDataRead_Resp = 0x5020,
            SafeDataRead_Err = 0x5021,
            ReadSafeObject_Req = 0x5003,
            ReadSafeObject_Resp = 0x5030,
            ReadSafeObject_Err = 0x5031,
        }

        /// <summary>
        /// Nine bytes: the header plus a 16-bit index and an 8-bit subindex.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ReadSafeObjectRequest
        {
            public byte CANSubAdr;
            public UInt16 frameCount;
            public byte numBytes;
            public FrameType frameType;
            public UInt16 index;
            public byte subindex;
        };

        /// <summary>
        /// Fourteen bytes. The first six match BaseFrame, so the header can be parsed before the
        /// rest of the answer arrives.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ReadSafeObjectAnswer
        {
            public byte CANSubAdr;
            public UInt16 frameCount;
            public byte numBytes;
            public FrameType frameType;
            public UInt16 index;
            public byte subindex;
            public byte dataSize;
            public UInt32 data;
        };

        /// <summary>
        /// Offset of the frame type, which is the first byte counted by numBytes.
        /// </summary>
        private const UInt32 NUMBYTES_OFS = 4;
        private const UInt32 ERROR_CODE_LEN = 4;
        protected const byte SERIALADDR_BROADCAST = 0xFF;
        /// <summary>
        /// Size of the safe data block in both directions. SafeDataWrite rejects any other length,
        /// and a successful SafeDataRead reads exactly this many bytes.
        /// </summary>
        private const byte SAFEDATA_LEN = 40;

        /// <summary>
        /// Post-increment counter: it returns the current value, then advances. After returning
        /// 1023 it wraps, so the next call returns 0. Each read uses up a value, so read it once
        /// per frame and keep the copy for the echo check.
        /// </summary>
        private UInt16 FrameCount
        {
            get
            {
                var current = _frameNumber;
                _frameNumber += 1;
                if (_frameNumber == 1024)
                    _frameNumber = 0;
                return current;
            }
        }

        /// <summary>
        /// Sends username and password, each prefixed by a one-byte length, and expects the
        /// username echoed back. With retryLoginOnFail, the errors LoginBusy, LoginLocked,
        /// LogoutFirst and WrongLogin trigger one Logout and one Login(false). The inner call
        /// cannot retry again, so recursion stops at one level.
        /// </summary>
        protected void Login(bool retryLoginOnFail)
        {
            if (_stream == null)
                throw new InvalidOperationException("Not connected");

            Trace.WriteLine($"BaseUABusConnection.Login {retryLoginOnFail}");

            // These are character counts. ASCII encoding writes one byte per character, so they
            // equal the byte counts sent below. Each must fit in one byte, and so must their sum
            // plus 4 in numBytes.
            int usernameLen = _username.Length, passwordLen = _password.Length;

            // numBytes = frame type (2) + username length byte (1) + username + password length
            // byte (1) + password. For example, user "ab" and password "xyz" give 3 + 2 + 1 + 3 =
            // 9.
            var frame = new BaseFrame()
            {
                CANSubAdr = _CANAddr,
                frameCount = FrameCount,
                numBytes = (byte)(3 + usernameLen + 1 + passwordLen),
                frameType = FrameType.Login_Req
            };

            var frameOut = new List<byte>(Marshal.SizeOf(frame) + 1 + usernameLen + 1 + passwordLen);
            frameOut.AddRange(GetBytes(frame));
            frameOut.Add((byte)usernameLen);
            frameOut.AddRange(Encoding.ASCII.GetBytes(_username));
            frameOut.Add((byte)passwordLen);
            frameOut.AddRange(Encoding.ASCII.GetBytes(_password));
            // This must come after the whole payload is in the list, because the CRC covers the
            // address byte and everything after it.
            if (_useSerial) BuildFullSerialFrame(frameOut);
            SendData(frameOut.ToArray());

            UInt16 crc16calc = 0;
            // A serial answer begins with the bus address byte, which seeds the running CRC. It
            // has to be consumed before the header is read.
            if (_useSerial) crc16calc = VerifyAnswerSerialAddr();

            var answerHeader = new BaseFrame();
            var answerHeaderIn = new byte[Marshal.SizeOf(answerHeader)];
            // Only the header is read first, because its frame type decides how many bytes follow.
            ReadData(answerHeaderIn);

            answerHeader = FromBytes<BaseFrame>(answerHeaderIn);

            // A different counter means this answer does not belong to the request just sent.
            if (answerHeader.frameCount != frame.frameCount)
                throw new InvalidDataException($"Login: wrong frameCount received: {answerHeader.frameCount}, frameCount sent: {frame.frameCount}");

            // CRC updates must follow wire order: address, header, then payload.
            if (_useSerial) crc16calc = CRC16_CCITT(answerHeaderIn, crc16calc);

            switch (answerHeader.frameType)
            {
                case FrameType.Login_Resp:
                    // The success payload is a length byte followed by the echoed username. On
                    // serial, both go into the CRC before the trailer is checked.
                    byte[] strLenTmp = new byte[1];
                    ReadData(strLenTmp);

                    byte[] strBufTmp = new byte[strLenTmp[0]];
                    ReadData(strBufTmp);

                    if (_useSerial)
                    {
                        crc16calc = CRC16_CCITT(strLenTmp, crc16calc);
                        crc16calc = CRC16_CCITT(strBufTmp, crc16calc);
                        VerifyCRC(crc16calc);
                    }

                    string receivedUsername = Encoding.ASCII.GetString(strBufTmp);
                    if (receivedUsername != _username)
                        throw new InvalidDataException($"Login: wrong username echo received: {receivedUsername}");
                    break;
                case FrameType.Login_Err:
                    ReadErrorFooter(crc16calc);
                    // ReadErrorFooter consumes the rest of the error answer, which leaves the
                    // stream aligned for the Logout that follows.
                    if (retryLoginOnFail)
                    {
                        // Relogin per sbloccare automaticamente il dispositivo
                        if (_lastDeviceErrCode == UABusErrCode.LoginBusy || _lastDeviceErrCode == UABusErrCode.LoginLocked ||
                                _lastDeviceErrCode == UABusErrCode.LogoutFirst || _lastDeviceErrCode == UABusErrCode.WrongLogin)
                        {
                            // The inner Login(false) either returns normally or throws, and that
                            // outcome becomes this call's outcome.
                            Logout();
                            Login(false);
                            return;
                        }
                    }
                    throw new UABusException($"Login: error {_lastDeviceErrCode}", _lastDeviceErrCode);
                default:
                    throw new InvalidDataException($"Login: unknown frameType received: {answerHeader.frameType}");
            }
        }

        /// <summary>
        /// Sends a bare header and expects a response carrying a length-prefixed string. The string
        /// is read and CRC-checked but not compared. A device error is raised as UABusException.
        /// </summary>
        protected void Logout()
        {
            if (_stream == null)
                throw new InvalidOperationException("Not connected");

            Trace.WriteLine("BaseUABusConnection.Logout");

            var frame = new BaseFrame()
            {
                CANSubAdr = _CANAddr,
                frameCount = FrameCount,
                numBytes = 2,
                frameType = FrameType.Logout_Req
            };

            var frameOut = new List<byte>(Marshal.SizeOf(frame));
            frameOut.AddRange(GetBytes(frame));
            if (_useSerial) BuildFullSerialFrame(frameOut);
            SendData(frameOut.ToArray());

            UInt16 crc16calc = 0;
            if (_useSerial) crc16calc = VerifyAnswerSerialAddr();

            var frameAns = new BaseFrame();
            var frameInBuf = new byte[Marshal.SizeOf(frameAns)];
            ReadData(frameInBuf);

            frameAns = FromBytes<BaseFrame>(frameInBuf);

            if (frameAns.frameCount != frame.frameCount)
                throw new InvalidDataException($"Logout: wrong frameCount received: {frameAns.frameCount}, frameCount sent: {frame.frameCount}");

            if (_useSerial) crc16calc = CRC16_CCITT(frameInBuf, crc16calc);

            switch (frameAns.frameType)
            {
                case FrameType.Logout_Resp:
                    byte[] strLenTmp = new byte[1];
                    ReadData(strLenTmp);

                    byte[] strBufTmp = new byte[strLenTmp[0]];
                    ReadData(strBufTmp);

                    if (_useSerial)
                    {
                        crc16calc = CRC16_CCITT(strLenTmp, crc16calc);
                        crc16calc = CRC16_CCITT(strBufTmp, crc16calc);
                        VerifyCRC(crc16calc);
                    }
                    break;
                case FrameType.Logout_Err:
                    ReadErrorFooter(crc16calc);
                    throw new UABusException($"Logout: error {_lastDeviceErrCode}", _lastDeviceErrCode);
                default:
                    throw new InvalidDataException($"Logout: unknown frameType received: {frameAns.frameType}");
            }
        }

        /// <summary>
        /// Reads one 32-bit value: sends a 9-byte request and reads the 6-byte answer header. On
        /// success it reads the remaining bytes into the same buffer, so the full answer struct can
        /// be parsed.
        /// </summary>
        public UInt32 ObjectRead_Unsafe(UInt16 index, byte subindex)
        {
            if (_stream == null)
                throw new InvalidOperationException("Not connected");

            Trace.WriteLine($"BaseUABusConnection.ObjectRead_Unsafe {index:X} {subindex}");

            var frame = new ReadSafeObjectRequest();
            int structLen = Marshal.SizeOf(frame);
            frame.CANSubAdr = _CANAddr;
            frame.frameCount = FrameCount;
            // 9 - 4 = 5 bytes: frame type, index and subindex.
            frame.numBytes = (byte)(structLen - NUMBYTES_OFS);
            frame.frameType = FrameType.ReadSafeObject_Req;
            frame.index = index;
            frame.subindex = subindex;

            var frameOut = new List<byte>(structLen);
            frameOut.AddRange(GetBytes(frame));
            if (_useSerial) BuildFullSerialFrame(frameOut);
            SendData(frameOut.ToArray());

            UInt16 crc16calc = 0;
            if (_useSerial) crc16calc = VerifyAnswerSerialAddr();

            var frameInData = new ReadSafeObjectAnswer();
            var frameInBuf = new byte[Marshal.SizeOf(frameInData)];
            // The header comes first: an error answer holds only the header and the error footer.
            var frameInHeader = new byte[Marshal.SizeOf(typeof(BaseFrame))];
            ReadData(frameInHeader);
            frameInHeader.CopyTo(frameInBuf, 0);

            // The buffer is only partly filled here, but frameCount and frameType lie in the
            // header. The other fields stay zero until the rest is read.
            frameInData = FromBytes<ReadSafeObjectAnswer>(frameInBuf);

            if (frameInData.frameCount != frame.frameCount)
                throw new InvalidDataException($"ObjectRead_Unsafe: wrong frameCount received: {frameInData.frameCount}, frameCount sent: {frame.frameCount}");

            if (_useSerial) crc16calc = CRC16_CCITT(frameInHeader, crc16calc);

            UInt32 responseData = 0;
            switch (frameInData.frameType)
            {
                case FrameType.ReadSafeObject_Resp:
                    // 14 - 6 = 8 bytes: index, subindex, size byte and value. The struct is parsed
                    // again so that data picks them up.
                    var frameInRest = new byte[frameInBuf.Length - frameInHeader.Length];
                    ReadData(frameInRest);
                    frameInRest.CopyTo(frameInBuf, frameInHeader.Length);
                    frameInData = FromBytes<ReadSafeObjectAnswer>(frameInBuf);
                    // The CRC runs over the header first, then the rest, in wire order.
                    if (_useSerial) VerifyCRC(CRC16_CCITT(frameInRest, crc16calc));
                    responseData = frameInData.data;
                    break;
                case FrameType.ReadSafeObject_Err:
                    ReadErrorFooter(crc16calc);
                    throw new UABusException($"ObjectRead_Unsafe: ERROR {_lastDeviceErrCode}", _lastDeviceErrCode);
                default:
                    throw new InvalidDataException($"ObjectRead_Unsafe: unknown frameType received: {frameInData.frameType}");
            }
            return responseData;
        }

        /// <summary>
        /// Sends exactly SAFEDATA_LEN bytes after the header, so numBytes = 6 + 40 - 4 = 42. The
        /// success answer is a bare header.
        /// </summary>
        public void SafeDataWrite(byte[] data)
        {
            if (_stream == null)
                throw new InvalidOperationException("Not connected");

            if (data == null || data.Length != SAFEDATA_LEN)
                throw new ArgumentException("buffer wrong data size", nameof(data));

            Trace.WriteLine("BaseUABusConnection.SafeDataWrite");

            var frame = new BaseFrame();
            var frameLen = Marshal.SizeOf(frame) + SAFEDATA_LEN;
            frame.CANSubAdr = _CANAddr;
            frame.frameCount = FrameCount;
            frame.numBytes = (byte)(frameLen - NUMBYTES_OFS);
            frame.frameType = FrameType.SafeDataWrite_Req;

            var frameOut = new List<byte>(frameLen + SAFEDATA_LEN);
            frameOut.AddRange(GetBytes(frame));
            frameOut.AddRange(data);
            if (_useSerial) BuildFullSerialFrame(frameOut);
            SendData(frameOut.ToArray());

            UInt16 crc16calc = 0;
            if (_useSerial) crc16calc = VerifyAnswerSerialAddr();

            var frameAns = new BaseFrame();
            var frameInBuf = new byte[Marshal.SizeOf(frameAns)];
            ReadData(frameInBuf);

            frameAns = FromBytes<BaseFrame>(frameInBuf);

            if (frameAns.frameCount != frame.frameCount)
                throw new InvalidDataException($"SafeDataWrite: wrong frameCount received: {frameAns.frameCount}, frameCount sent: {frame.frameCount}");

            if (_useSerial) crc16calc = CRC16_CCITT(frameInBuf, crc16calc);

            switch (frameAns.frameType)
            {
                // The success answer has no payload, so the CRC trailer follows the header
                // directly.
                case FrameType.SafeDataWrite_Resp:
                    if (_useSerial) VerifyCRC(crc16calc);
                    break;
                case FrameType.SafeDataWrite_Err:
                    ReadErrorFooter(crc16calc);
                    throw new UABusException($"SafeDataWrite: ERROR {_lastDeviceErrCode}", _lastDeviceErrCode);
                default:
                    throw new InvalidDataException($"SafeDataWrite: unknown frameType received: {frameAns.frameType}");
            }
        }

        /// <summary>
        /// Sends a bare header and, on success, returns a new array of SAFEDATA_LEN bytes read
        /// right after the answer header. Every other branch throws, so null is never returned.
        /// </summary>
        public byte[] SafeDataRead()
        {
            if (_stream == null)
                throw new InvalidOperationException("Not connected");

            Trace.WriteLine("BaseUABusConnection.SafeDataRead");

            var frame = new BaseFrame();
            var frameLen = Marshal.SizeOf(frame);
            frame.CANSubAdr = _CANAddr;
            frame.frameCount = FrameCount;
            frame.numBytes = (byte)(frameLen - NUMBYTES_OFS);
            frame.frameType = FrameType.SafeDataRead_Req;

            var frameOut = new List<byte>(frameLen);
            frameOut.AddRange(GetBytes(frame));
            if (_useSerial) BuildFullSerialFrame(frameOut);
            SendData(frameOut.ToArray());

            UInt16 crc16calc = 0;
            if (_useSerial) crc16calc = VerifyAnswerSerialAddr();

            var frameAns = new BaseFrame();
            var frameInBuf = new byte[Marshal.SizeOf(frameAns)];
            ReadData(frameInBuf);

            frameAns = FromBytes<BaseFrame>(frameInBuf);

            if (frameAns.frameCount != frame.frameCount)
                throw new InvalidDataException($"SafeDataRead: wrong frameCount received: {frameAns.frameCount}, frameCount sent: {frame.frameCount}");

            if (_useSerial) crc16calc = CRC16_CCITT(frameInBuf, crc16calc);

            byte[] ansData = null;
            switch (frameAns.frameType)
            {
                case FrameType.SafeDataRead_Resp:
                    byte[] buf = new byte[SAFEDATA_LEN];
                    ReadData(buf);
                    if (_useSerial)
                    {
                        crc16calc = CRC16_CCITT(buf, crc16calc);
                        VerifyCRC(crc16calc);
                    }
                    ansData = buf;
                    break;
                case FrameType.SafeDataRead_Err:
                    ReadErrorFooter(crc16calc);
                    throw new UABusException($"SafeDataRead: ERROR {_lastDeviceErrCode}", _lastDeviceErrCode);
                default:
                    throw new InvalidDataException($"SafeDataRead: unknown frameType received: {frameAns.frameType}");
            }
            return ansData;
        }

        /// <summary>
        /// True from the moment a subclass assigns _stream until Dispose clears it.
        /// </summary>
        public bool IsConnected => _stream != null;

        /// <summary>
        /// Consumes the address byte of a serial answer and returns a CRC seeded with 0xFFFF over
        /// that byte. Callers extend it with each later chunk. When _UAbusAddr is
        /// SERIALADDR_BROADCAST, any address is accepted.
        /// </summary>
        private UInt16 VerifyAnswerSerialAddr()
        {
            byte[] serialAddr = new byte[1];
            ReadData(serialAddr);

            if (_UAbusAddr != SERIALADDR_BROADCAST && serialAddr[0] != _UAbusAddr)
                throw new InvalidDataException($"VerifyAnswerSerialAddr: serial address error: got {serialAddr[0]}, expected {_UAbusAddr}");

            return CRC16_CCITT(serialAddr, 0xFFFF);
        }

        /// <summary>
        /// Converts a bare frame into a serial one in place: address byte first, then the CRC16
        /// over address plus frame, appended in BitConverter's host byte order. For example, a
        /// 6-byte header becomes 1 + 6 + 2 = 9 bytes.
        /// </summary>
        private UInt16 BuildFullSerialFrame(List<byte> frame)
        {
            frame.Insert(0, _UAbusAddr);
            UInt16 crc16calc = CRC16_CCITT(frame.ToArray(), 0xFFFF);
            frame.AddRange(BitConverter.GetBytes(crc16calc));
            return crc16calc;
        }

        /// <summary>
        /// Reads the 2-byte trailer with the same BitConverter order used when sending. Call it
        /// only after every answer byte has gone into crc16calc, or the values differ.
        /// </summary>
        private void VerifyCRC(UInt16 crc16calc)
        {
            byte[] receivedCRC = new byte[2];
            ReadData(receivedCRC);

            UInt16 crc16received = BitConverter.ToUInt16(receivedCRC, 0);
            if (crc16received != crc16calc)
                throw new InvalidDataException($"CRC fail (calculated {crc16calc}, response CRC: {crc16received})");
        }

        /// <summary>
        /// Reads the 5-byte footer that follows an error header and checks the CRC on serial. The
        /// code is stored only after that check passes, so a CRC failure leaves the previous code
        /// in place.
        /// </summary>
        private void ReadErrorFooter(UInt16 crc16calc)
        {
            var err = new ErrorFooter();
            var errInBuff = new byte[Marshal.SizeOf(err)];
            ReadData(errInBuff);

            err = FromBytes<ErrorFooter>(errInBuff);

            if (_useSerial)
            {
                crc16calc = CRC16_CCITT(errInBuff, crc16calc);
                VerifyCRC(crc16calc);
            }

            _lastDeviceErrCode = err.errorCode;
        }

        private void SendData(byte[] dataOut)
        {
            _stream.Write(dataOut, 0, dataOut.Length);

            // Serial writes are flushed so the whole frame is sent before the answer is awaited.
            if (_useSerial)
                _stream.Flush();
        }

        /// <summary>
        /// Loops because a single Read may return fewer bytes than requested. A Read of 0 means the
        /// stream has ended and raises EndOfStreamException. Waiting is bounded by the stream's
        /// ReadTimeout.
        /// </summary>
        private void ReadData(byte[] dataIn)
        {
            int len = dataIn.Length;
            int done = 0;

            while (len > 0)
            {
                int read = _stream.Read(dataIn, done, len);
                if (read == 0)
                    throw new EndOfStreamException("Connection closed");
                done += read;
                len = dataIn.Length - done;
        }
        }

        /// <summary>
        /// Bit-by-bit, most-significant-bit-first CRC-16 with polynomial 0x1021 and a
        /// caller-supplied start value. Chunks can therefore be chained: passing A's result when
        /// processing B gives the same value as one pass over A followed by B.
        /// </summary>
        private UInt16 CRC16_CCITT(byte[] data, UInt16 prevCRC = 0xFFFF)
        {
            for (int i = 0; i < data.Length; i++)
            {
                byte b = data[i];
                for (int j = 0; j < 8; j++)
                {
                    // (prevCRC & 0x8000) >> 8 moves the CRC's top bit to 0x80 so it can be
                    // compared with the data byte's top bit. When the two differ, the shifted CRC
                    // is XORed with the polynomial.
                    if ((((prevCRC & 0x8000) >> 8) ^ (b & 0x80)) != 0)
                        prevCRC = (UInt16)((prevCRC << 1) ^ 0x1021);
                    else
                        prevCRC <<= 1;
                    // Brings the next data bit to 0x80; b is a byte, so the bit just used falls
                    // off.
                    b <<= 1;
                }
            }
            return prevCRC;
        }
    }
}
