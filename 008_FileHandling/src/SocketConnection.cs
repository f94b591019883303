/*
 * Opens a TCP connection from a connection string, optionally wrapped in TLS, and gives the stream
 * to BaseUABusConnection with serial framing off. Connect then logs in. Disconnect logs out and
 * releases the client.
 */
using System;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;

namespace FileHandling
{
    public sealed class SocketConnection : BaseUABusConnection, IUABusConnection
    {
        private const int UABUS_TCP_PORT = 17221;
        private const int UABUS_TCP_SSL_PORT = 17222;

        /// <summary>
        /// _connTimeout bounds only the TCP connect. The inherited _timeout applies to reads and
        /// writes.
        /// </summary>
        private int _connTimeout;
        private string _ipHostname;
        private bool _sslEnabled;
        private TcpClient _tcpClient;

        /// <summary>
        /// Connessione ethernet (TCP/IP) a KFlash
        /// </summary>
        /// <param name="commString">"Timeout,CANaddr,Username,Password,TCPIP,Hostname,ConnectionTimeout[,SSL]"</param>
        public void Connect(string commString)
        {
            if (string.IsNullOrEmpty(commString))
                throw new ArgumentNullException(nameof(commString));
            if (IsConnected)
                throw new InvalidOperationException("Already connected");
            if (!GetTcpConnectionParams(commString))
                throw new ArgumentException("Configuration parameter error", nameof(commString));

            _stream = null;
            _tcpClient = new TcpClient();

            // With SSL the TLS port is used, and the handshake completes before any frame is sent.
            // The host name passed in is the name the server certificate is checked against.
            if (_sslEnabled)
            {
                // Wait returns false if the connect does not finish within _connTimeout
                // milliseconds. A connect that fails outright surfaces as an exception from Wait
                // instead.
                if (!_tcpClient.ConnectAsync(_ipHostname, UABUS_TCP_SSL_PORT).Wait(_connTimeout))
                    throw new TimeoutException($"Can open TCP connection to {_ipHostname}:{UABUS_TCP_SSL_PORT}");

                var sslStream = new SslStream(_tcpClient.GetStream(), false, new RemoteCertificateValidationCallback(ValidateServerCertificate), null);
                sslStream.AuthenticateAsClient(_ipHostname);
                _stream = sslStream;
            }
            else
            {
                if (!_tcpClient.ConnectAsync(_ipHostname, UABUS_TCP_PORT).Wait(_connTimeout))
                    throw new TimeoutException($"Can open TCP connection to {_ipHostname}:{UABUS_TCP_PORT}");
                _stream = _tcpClient.GetStream();
            }

            // The timeouts are set on the outermost stream, the TLS one when SSL is on, because
            // that is the stream Login uses.
            _stream.ReadTimeout = _timeout;
            _stream.WriteTimeout = _timeout;

            Login(true);
        }

        public void Disconnect()
        {
            if (!IsConnected)
                throw new InvalidOperationException("Not connected");

            // Logout errors are ignored so that the client is always disposed.
            try
            {
                Logout();
            }
            catch { }

            Dispose();
        }

        /// <summary>
        /// Can be called repeatedly: a later call finds _tcpClient null and only clears _stream
        /// again.
        /// </summary>
        public void Dispose()
        {
            if (_tcpClient != null)
            {
                _tcpClient.Dispose();
                _tcpClient = null;
            }
            _stream = null;
        }

        /// <summary>
        /// Needs at least seven fields, with "TCPIP" in the fifth. For example,
        /// "1000,5,user,pw,TCPIP,host,3000,SSL" gives a 1000 ms I/O timeout, a 3000 ms connect
        /// timeout and TLS. A separator character inside the host or password splits it into extra
        /// fields.
        /// </summary>
        private bool GetTcpConnectionParams(string commString)
        {
            bool retVal = false;

            string[] single_string = commString.Split(new char[] { ',', ':', '#' });
            if (single_string.Length > 6 &&
                single_string[4] == "TCPIP")
            {
                _useSerial = false;
                _timeout = Convert.ToInt32(single_string[0]);
                _CANAddr = Convert.ToByte(single_string[1]);
                _username = single_string[2];
                _password = single_string[3];
                _ipHostname = single_string[5];
                _connTimeout = Convert.ToInt32(single_string[6]);

                // Without an eighth field, _sslEnabled keeps its previous value, which is false on
                // a new instance.
                if (single_string.Length > 7)
                    _sslEnabled = single_string[7] == "SSL";

                retVal = true;
            }
            return retVal;
        }

        /// <summary>
        /// Accepts a certificate with no policy errors and rejects any name mismatch or missing
        /// certificate. For the remaining cases (chain errors) it accepts only if a new chain with
        /// default verification flags builds for the first chain element, the server's own
        /// certificate.
        /// </summary>
        private static bool ValidateServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            if (sslPolicyErrors == SslPolicyErrors.None)
                return true;

            if ((sslPolicyErrors & (SslPolicyErrors.RemoteCertificateNameMismatch | SslPolicyErrors.RemoteCertificateNotAvailable)) != 0)
                return false;

            bool retVal;
            using (var ch = new X509Chain())
            {
                ch.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag;
                retVal = ch.Build(chain.ChainElements[0].Certificate);
                ch.Reset();
            }
            return retVal;
        }
    }
}
