/*
 * Opens a serial port described by a connection string and hands its base stream to
 * BaseUABusConnection in serial mode. Connect then logs in. Disconnect logs out and releases the
 * port.
 */
using System;
using System.IO.Ports;

namespace FileHandling
{
    public sealed class SerialConnection : BaseUABusConnection, IUABusConnection
    {
        private const int BAUD_RATE = 921600;
        
        private const int BAUD_RATE_BLUETOOTH = 115200;
        
        private SerialPort _serialPort;
        private string _comPort;

        /// <summary>
        /// Connessione seriale a KFlash
        /// </summary>
        /// <param name="commString">"Timeout,CANaddr,Username,Password,COM,COMport"</param>
        public void Connect(string commString)
        {
            if (string.IsNullOrEmpty(commString))
                throw new ArgumentNullException(nameof(commString));
            // The order matters: parse, open the port, set _stream and its timeouts, then Login,
            // because Login throws while _stream is null.
            if (IsConnected)
                throw new InvalidOperationException("Already connected");
            if (!GetSerialConnectionParams(commString))
                throw new ArgumentException("Configuration parameter error", nameof(commString));

            _stream = null;
            _serialPort = new SerialPort(_comPort, BAUD_RATE, Parity.None, 8, StopBits.One);

            try
            {
                _serialPort.Open();
            }
            catch (ArgumentOutOfRangeException ex) when (ex.ParamName == "baudRate")
            {
                // Nel caso di porta bluetooth ma BAUD_RATE non supportato riprovo con BAUD_RATE_BLUETOOTH
                _serialPort.BaudRate = BAUD_RATE_BLUETOOTH;
                _serialPort.Open();
            }

            // _stream is assigned only after Open succeeds, so a failed Open leaves IsConnected
            // false.
            _stream = _serialPort.BaseStream;
            _stream.ReadTimeout = _timeout;
            _stream.WriteTimeout = _timeout;

            // If Login throws, the port stays open and IsConnected stays true until Dispose runs.
            Login(true);
        }

        public void Disconnect()
        {
            if (!IsConnected)
                throw new InvalidOperationException("Not connected");

            // Logout errors are ignored so that the port is always released.
            try
            {
                Logout();
            }
            catch { }

            Dispose();
        }

        /// <summary>
        /// Can be called repeatedly: a later call finds _serialPort null and only clears _stream
        /// again.
        /// </summary>
        public void Dispose()
        {
            if (_serialPort != null)
            {
                _serialPort.Dispose();
                _serialPort = null;
            }
            _stream = null;
        }

        /// <summary>
        /// Splits on ',', ':' and '#', so no field, including the password, may contain those
        /// characters. Exactly six fields are accepted, with "COM" in the fifth. For example,
        /// "1000,5,user,pw,COM,COM3" gives a 1000 ms timeout, CAN address 5 and port COM3. A bad
        /// number throws from Convert instead of returning false.
        /// </summary>
        private bool GetSerialConnectionParams(string commString)
        {
            bool retVal = false;

            string[] single_string = commString.Split(new char[] { ',', ':', '#' });
            if (single_string.Length == 6 &&
                single_string[4] == "COM")
            {
                _useSerial = true;
                _timeout = Convert.ToInt32(single_string[0]);
                _CANAddr = Convert.ToByte(single_string[1]);
                _username = single_string[2];
                _password = single_string[3];
                _comPort = single_string[5];

                // Broadcast, so answers carrying any serial address are accepted.
                _UAbusAddr = SERIALADDR_BROADCAST;
                retVal = true;
            }
            return retVal;
        }
    }
}
