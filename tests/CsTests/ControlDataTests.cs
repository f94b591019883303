/*
 * Integration tests drive ControlData and the two IUABusConnection transports against the
 * kflash.py process that KFlashDevice starts. Through IClassFixture, xUnit shares one KFlashDevice
 * across these tests and disposes it after the last one. Every test therefore talks to a device
 * with serial number 4711, hardware code 7 and password 1234. The TCP, TLS and serial connection
 * strings all come from the fixture, which holds the random host and the temp folder for the
 * serial device and certificate. A test that needs a session first calls IdentifyAndReset and then
 * InitiateSession.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using FileHandling;
using Xunit;
using CD = ControlData;

namespace CsTests
{
    /// <summary>
    /// Runs stubs/kflash/kflash.py on its own loopback address (the client's ports are fixed),
    /// with a pty for the serial transport, and ends it on Dispose.
    /// </summary>
    public sealed class KFlashDevice : IDisposable
    {
        /// <summary>
        /// FwVersion must equal what ReadIdentity reports for the "--fw-version 1.2" option below.
        /// </summary>
        public const uint SerialNo = 4711, HwCode = 7, FwVersion = 0x01020000;
        /// <summary>
        /// Every fixture instance shares this Random, and Random is not thread-safe, hence the lock
        /// around it.
        /// </summary>
        private static readonly Random s_random = new Random();
        private readonly Process _process;
        private readonly string _folder;

        public KFlashDevice() : this($"--serial-number {SerialNo} --hw-code {HwCode} --fw-version 1.2 --password 1234")
        {
        }

        /// <summary>options: kflash.py's device options (serial number, identity, password).</summary>
        internal KFlashDevice(string options)
        {
            // A fresh folder per instance keeps each fixture's serial device file and certificate
            // apart; Dispose deletes it.
            _folder = Path.Combine(Path.GetTempPath(), "kflash" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_folder);
            // At most five attempts, each on a new random 127.x.y.z address, because the fixed
            // client ports can clash on one address; the fifth failure throws.
            for (int attempt = 0; _process == null; attempt++)
            {
                lock (s_random)
                    Host = $"127.{s_random.Next(1, 255)}.{s_random.Next(1, 255)}.{s_random.Next(1, 255)}";
                var p = StandIn.Start("kflash/kflash.py", $"--host {Host} --serial {_folder}/COM1 --cert {Certificate} {options} --time-limit 300");
                // Only this exact first stdout line counts as started; any other line, or null at
                // end of stream, means another attempt.
                if (p.StandardOutput.ReadLine() == "kflash ready " + Host)
                    _process = p;
                else if (attempt == 4)
                    throw new InvalidOperationException("kflash stand-in did not start");
            }
        }

        public string Host { get; private set; }

        /// <summary>The stand-in's self-signed TLS certificate.</summary>
        public string Certificate => Path.Combine(_folder, "kflash.crt");

        /// <summary>
        /// The password field lets a test send a wrong login with otherwise identical settings.
        /// </summary>
        public string Tcp(string password = "admin") => $"3000,1,admin,{password},TCPIP,{Host},3000";

        public string Tls => Tcp() + ",SSL";

        public string Serial => $"3000,1,admin,admin,COM,{_folder}/COM1";

        /// <summary>
        /// WaitForExit also runs when the process had already ended, so it is gone before Dispose
        /// deletes its folder.
        /// </summary>
        public void Kill()
        {
            if (!_process.HasExited)
                _process.Kill();
            _process.WaitForExit();
        }

        public void Dispose()
        {
            Kill();
            Directory.Delete(_folder, true);
        }
    }

    public class ControlDataTests : IClassFixture<KFlashDevice>
    {
        private readonly KFlashDevice _device;

        public ControlDataTests(KFlashDevice device)
        {
            _device = device;
        }

        private sealed class LastProgress : IProgress<int>
        {
            public int Value;
            public void Report(int value) => Value = value;
        }

        private CD.ControlData Connect(string commString)
        {
            var ctrl = new CD.ControlData();
            ctrl.Connect(commString);
            return ctrl;
        }

        private static void OpenSession(CD.ControlData ctrl)
        {
            ctrl.InitiateSession(ctrl.IdentifyAndReset(true), "1234");
        }

        // A certificate that no trusted root vouches for is refused; trusted (in Mono's user store,
        // as certmgr -add -c Trust puts it), the same one is taken.
        [Fact]
        public void ConnectsOverTlsOnceTheCertificateIsTrusted()
        {
            // The first connect must fail before the certificate goes into the user's Root store.
            Assert.Throws<AuthenticationException>(() => Connect(_device.Tls));
            var cert = new X509Certificate2(_device.Certificate);
            var store = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadWrite);
            store.Add(cert);
            try
            {
                using (var ctrl = Connect(_device.Tls))
                    Assert.Equal((KFlashDevice.HwCode, KFlashDevice.FwVersion), ctrl.ReadIdentity(false));
            }
            finally
            {
                // Removing the certificate in finally keeps a failed assertion from leaving it
                // trusted for later tests.
                store.Remove(cert);
                store.Close();
            }
        }

        // An error answer to an object read is the header and the error footer alone; the next
        // read still gets its own answer.
        [Fact]
        public void RefusedObjectReadKeepsTheLinkInStep()
        {
            // The same check runs over both transports: 0x2000 is refused, and 0x1000 must then
            // return the hardware code.
            foreach (var conn in new IUABusConnection[] { new SocketConnection(), new SerialConnection() })
                using (conn)
                {
                    conn.Connect(conn is SerialConnection ? _device.Serial : _device.Tcp());
                    Assert.Throws<UABusException>(() => conn.ObjectRead_Unsafe(0x2000, 0));
                    Assert.Equal(KFlashDevice.HwCode, conn.ObjectRead_Unsafe(0x1000, 0));
                }
        }

        [Fact]
        public void ConnectsOverSerial()
        {
            using (var ctrl = Connect(_device.Serial))
            {
                Assert.Equal(KFlashDevice.SerialNo, ctrl.IdentifyAndReset(true));
                Assert.Equal((KFlashDevice.HwCode, KFlashDevice.FwVersion), ctrl.ReadIdentity(false));
            }
        }

        [Fact]
        public void WrongLoginIsRefusedAndNotReportedAsConnected()
        {
            using (var ctrl = new CD.ControlData())
            {
                // After a refused login neither flag may report a link, and the same instance must
                // still connect with the right password.
                Assert.Throws<FileHandling.UABusException>(() => ctrl.Connect(_device.Tcp("wrong")));
                Assert.False(ctrl.IsConnected);
                Assert.False(ctrl.IsPingOK);

                ctrl.Connect(_device.Tcp());
                Assert.True(ctrl.IsConnected);
            }
        }

        [Fact]
        public void CanceledDownloadStopsBeforeTheFirstTelegram()
        {
            using (var ctrl = Connect(_device.Tcp()))
            {
                OpenSession(ctrl);
                var progress = new LastProgress();
                // A token created already canceled must stop the download before any Report, so
                // LastProgress keeps its default 0.
                Assert.Throws<OperationCanceledException>(() =>
                    ctrl.DownloadSafeFile(new uint[12], progress, new CancellationToken(true)));
                Assert.Equal(0, progress.Value);
            }
        }
    }
}
