using FileHandling;
using System;
using System.Threading;

namespace ControlData {
    /// <summary>
    /// Connection to the safety module behind a KFlash gateway, over FileHandling's UABus link
    /// (SocketConnection for a "TCPIP" comm string, SerialConnection for "COM").
    ///
    /// Unsafe objects (ObjectRead_Unsafe, no session needed), subindex 0:
    ///   0x1000 hardware code, 0x1001 firmware version (major &lt;&lt; 24 | minor &lt;&lt; 16),
    ///   0x1003 timestamp of the last store (Unix seconds, 0 = never stored).
    ///
    /// Safe telegram: one SafeDataWrite of 40 bytes, then one SafeDataRead of the 40-byte answer.
    /// Both are ten UInt32, little-endian:
    ///   w0 control word, w1 serial number, w2 word offset, w3 word count (0..5),
    ///   w4..w8 data, w9 Crypter.crc32_e chained from 0 over w0..w8.
    /// The answer has the same layout: w0 echoes the control word (with 0x80 added when the device
    /// refuses), w1 is the device's serial number, w2/w3 echo the request, w9 is its CRC.
    /// Control words (the request's w1 must hold the device's serial number, except for 0x10):
    ///   0x10 identify and reset: w2 = 1 identify, 0 end the session. Ends any session and reloads
    ///        the work image from the stored image.
    ///   0x40 initiate session: w4 = password word (the password as a decimal number).
    ///   0x41 safe identity (session): answer w4 = hardware code, w5 = firmware version.
    ///   0x42 write w3 words of w4.. to the work image at w2 (session).
    ///   0x43 read w3 words of the work image at w2 into the answer's w4.. (session).
    ///   0x44 store (session): the device checks that the second half of the written image is the
    ///        inverse of the first, copies it to the stored image and sets the timestamp.
    /// </summary>
    public class ControlData : IDisposable {
        private const byte CTRL_IDENTIFY_RESET = 0x10;
        internal const byte CTRL_INIT_SESSION = 0x40;
        private const byte CTRL_READ_IDENTITY = 0x41;
        private const byte CTRL_WRITE_BLOCK = 0x42;
        private const byte CTRL_READ_BLOCK = 0x43;
        private const byte CTRL_STORE = 0x44;
        private const uint CTRL_REFUSED = 0x80;
        private const int TELEGRAM_WORDS = 10;
        private const int BLOCK_WORDS = 5;

        private const ushort OBJINDEX_HWCODE = 0x1000;
        private const ushort OBJINDEX_FWVERSION = 0x1001;
        private const ushort OBJINDEX_TIMESTAMP = 0x1003;

        private const int PING_PERIOD_MS = 1000;

        private readonly object _linkLock = new object();
        private readonly Timer _pingTimer;
        private volatile IUABusConnection _conn;
        private volatile bool _pingOK;
        private volatile bool _sessionOK;
        private uint _serialNo;

        /// <summary>
        /// Raised whenever IsPingOK changes, possibly off the UI thread and while the link is held.
        /// </summary>
        public event EventHandler PingStateChanged;

        public ControlData() {
            _pingTimer = new Timer(Ping);
        }

        public bool IsConnected => _conn != null && _conn.IsConnected;

        public bool IsPingOK => _pingOK;

        public bool SessionOK => _sessionOK;

        public void Connect(string commString) {
            lock (_linkLock) {
                if (_conn != null) {
                    throw new InvalidOperationException("Already connected");
                }

                string[] fields = (commString ?? "").Split(new char[] { ',', ':', '#' });
                IUABusConnection conn;
                if (fields.Length > 4 && fields[4] == "COM") {
                    conn = new SerialConnection();
                }
                else {
                    conn = new SocketConnection();
                }

                // A failed login leaves the link's stream open, so it is closed here and the
                // connection is not kept.
                try {
                    conn.Connect(commString);
                }
                catch {
                    conn.Dispose();
                    throw;
                }

                _conn = conn;
                _sessionOK = false;
                SetPingOK(true);
            }
            _pingTimer.Change(PING_PERIOD_MS, PING_PERIOD_MS);
        }

        public void Disconnect() {
            _pingTimer.Change(Timeout.Infinite, Timeout.Infinite);
            lock (_linkLock) {
                if (_conn != null) {
                    _conn.Disconnect();
                    _conn = null;
                }
                _sessionOK = false;
                SetPingOK(false);
            }
        }

        public uint IdentifyAndReset(bool identify) {
            _sessionOK = false;
            uint[] answer = Exchange(CTRL_IDENTIFY_RESET, 0, identify ? 1u : 0u, 0, null);
            _serialNo = answer[1];
            return answer[1];
        }

        public void InitiateSession(uint serialNo, string password) {
            _sessionOK = false;
            _serialNo = serialNo;
            Exchange(CTRL_INIT_SESSION, serialNo, 0, 0, new uint[] { uint.Parse(password) });
            _sessionOK = true;
        }

        public (uint hwCode, uint fwVersion) ReadIdentity(bool safeRead) {
            if (safeRead) {
                uint[] answer = Exchange(CTRL_READ_IDENTITY, _serialNo, 0, 0, null);
                return (answer[4], answer[5]);
            }
            lock (_linkLock) {
                IUABusConnection conn = GetConnection();
                return (conn.ObjectRead_Unsafe(OBJINDEX_HWCODE, 0), conn.ObjectRead_Unsafe(OBJINDEX_FWVERSION, 0));
            }
        }

        public void DownloadSafeFile(uint[] image, IProgress<int> progress, CancellationToken ct) {
            for (int offset = 0; offset < image.Length; offset += BLOCK_WORDS) {
                ct.ThrowIfCancellationRequested();
                int count = Math.Min(BLOCK_WORDS, image.Length - offset);
                uint[] data = new uint[count];
                Array.Copy(image, offset, data, 0, count);
                Exchange(CTRL_WRITE_BLOCK, _serialNo, (uint)offset, (uint)count, data);
                progress?.Report(offset + count);
            }
        }

        public uint[] UploadSafeFile(uint safeFileSize, IProgress<int> progress, CancellationToken ct) {
            uint[] image = new uint[safeFileSize];
            for (int offset = 0; offset < image.Length; offset += BLOCK_WORDS) {
                ct.ThrowIfCancellationRequested();
                int count = Math.Min(BLOCK_WORDS, image.Length - offset);
                uint[] answer = Exchange(CTRL_READ_BLOCK, _serialNo, (uint)offset, (uint)count, null);
                Array.Copy(answer, 4, image, offset, count);
                progress?.Report(offset + count);
            }
            return image;
        }

        /// <summary>
        /// Reads the whole work image back and returns the CRC word at crcObjectOffset.
        /// </summary>
        public uint ReadCRC(uint safeFileSize, int crcObjectOffset, IProgress<int> progress, CancellationToken ct) {
            return UploadSafeFile(safeFileSize, progress, ct)[crcObjectOffset];
        }

        public void SafeFileStore() {
            Exchange(CTRL_STORE, _serialNo, 0, 0, null);
        }

        public uint ReadTimeStamp() {
            lock (_linkLock) {
                return GetConnection().ObjectRead_Unsafe(OBJINDEX_TIMESTAMP, 0);
            }
        }

        public void Dispose() {
            if (_conn != null) {
                Disconnect();
            }
            _pingTimer.Dispose();
        }

        private IUABusConnection GetConnection() {
            IUABusConnection conn = _conn;
            if (conn == null) {
                throw new InvalidOperationException("Not connected");
            }
            return conn;
        }

        /// <summary>
        /// Sends one safe telegram and returns the checked answer's ten words.
        /// </summary>
        private uint[] Exchange(byte ctrl, uint serialNo, uint offset, uint count, uint[] data) {
            uint[] words = new uint[TELEGRAM_WORDS];
            words[0] = ctrl;
            words[1] = serialNo;
            words[2] = offset;
            words[3] = count;
            data?.CopyTo(words, 4);
            words[TELEGRAM_WORDS - 1] = TelegramCRC(words);

            byte[] buf = new byte[TELEGRAM_WORDS * 4];
            Buffer.BlockCopy(words, 0, buf, 0, buf.Length);
            lock (_linkLock) {
                IUABusConnection conn = GetConnection();
                conn.SafeDataWrite(buf);
                buf = conn.SafeDataRead();
            }

            uint[] answer = new uint[TELEGRAM_WORDS];
            Buffer.BlockCopy(buf, 0, answer, 0, buf.Length);
            uint crc = TelegramCRC(answer);
            if (answer[TELEGRAM_WORDS - 1] != crc) {
                throw new InvalidAnswerException("Wrong telegram CRC", answer[TELEGRAM_WORDS - 1], crc, ctrl);
            }
            if (answer[0] == (ctrl | CTRL_REFUSED)) {
                throw new InvalidAnswerException($"Telegram 0x{ctrl:X2} refused", answer[0], ctrl, ctrl);
            }
            if (answer[0] != ctrl || answer[2] != offset || answer[3] != count) {
                throw new InvalidAnswerException($"Wrong answer to telegram 0x{ctrl:X2}", answer[0], ctrl, ctrl);
            }
            return answer;
        }

        private static uint TelegramCRC(uint[] words) {
            uint crc = 0;
            for (int i = 0; i < TELEGRAM_WORDS - 1; i++) {
                crc = Crypter.Crypter.crc32_e(words[i], crc);
            }
            return crc;
        }

        /// <summary>
        /// Timer callback: reads the hardware code. It skips a turn while a transfer holds the link.
        /// </summary>
        private void Ping(object state) {
            if (!Monitor.TryEnter(_linkLock)) {
                return;
            }
            try {
                if (_conn != null) {
                    _conn.ObjectRead_Unsafe(OBJINDEX_HWCODE, 0);
                    SetPingOK(true);
                }
            }
            catch {
                SetPingOK(false);
            }
            finally {
                Monitor.Exit(_linkLock);
            }
        }

        private void SetPingOK(bool ok) {
            if (_pingOK != ok) {
                _pingOK = ok;
                PingStateChanged?.Invoke(this, EventArgs.Empty);
            }
        }
    }
}
