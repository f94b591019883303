using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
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
        public const uint SerialNo = 4711, HwCode = 7, FwVersion = 0x01020000;
        private static readonly Random s_random = new Random();
        private readonly Process _process;
        private readonly string _folder;

        public KFlashDevice() : this($"--serial-number {SerialNo} --hw-code {HwCode} --fw-version 1.2 --password 1234")
        {
        }

        /// <summary>options: kflash.py's device options (serial number, identity, password).</summary>
        internal KFlashDevice(string options)
        {
            _folder = Path.Combine(Path.GetTempPath(), "kflash" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_folder);
            for (int attempt = 0; _process == null; attempt++)
            {
                lock (s_random)
                    Host = $"127.{s_random.Next(1, 255)}.{s_random.Next(1, 255)}.{s_random.Next(1, 255)}";
                var p = StandIn.Start("kflash/kflash.py", $"--host {Host} --serial {_folder}/COM1 {options} --time-limit 300");
                if (p.StandardOutput.ReadLine() == "kflash ready " + Host)
                    _process = p;
                else if (attempt == 4)
                    throw new InvalidOperationException("kflash stand-in did not start");
            }
        }

        public string Host { get; private set; }

        public string Tcp(string password = "admin") => $"3000,1,admin,{password},TCPIP,{Host},3000";

        public string Tls => Tcp() + ",SSL";

        public string Serial => $"3000,1,admin,admin,COM,{_folder}/COM1";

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
        private const uint PreConfigCRC = 0x5AFE5AFE;
        private const int CrcOffset = 3;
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

        /// <summary>Safe image of 12 plain words (A, then B = ~A) made by Crypter.</summary>
        private static (uint[] image, uint crc) BuildImage(uint seed)
        {
            var values = new uint[12];
            for (int i = 0; i < values.Length; i++)
                values[i] = seed + (uint)i;
            var crypter = new Crypter.Crypter();
            crypter.Validate(values, new Crypter.IParamValidator[values.Length], PreConfigCRC, CrcOffset);
            uint[] image = crypter.SaveToBuffer();
            return (image, image[CrcOffset]);
        }

        private static void DownloadAndStore(CD.ControlData ctrl, uint[] image)
        {
            OpenSession(ctrl);
            ctrl.DownloadSafeFile(image, null, CancellationToken.None);
            ctrl.SafeFileStore();
            ctrl.IdentifyAndReset(false);
        }

        [Fact]
        public void ConnectsOverTcpAndReadsIdentityUnsafe()
        {
            using (var ctrl = Connect(_device.Tcp()))
            {
                Assert.True(ctrl.IsConnected);
                Assert.True(ctrl.IsPingOK);
                Assert.Equal((KFlashDevice.HwCode, KFlashDevice.FwVersion), ctrl.ReadIdentity(false));
            }
        }

        [Fact]
        public void ConnectsOverTls()
        {
            using (var ctrl = Connect(_device.Tls))
                Assert.Equal((KFlashDevice.HwCode, KFlashDevice.FwVersion), ctrl.ReadIdentity(false));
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
                Assert.Throws<FileHandling.UABusException>(() => ctrl.Connect(_device.Tcp("wrong")));
                Assert.False(ctrl.IsConnected);
                Assert.False(ctrl.IsPingOK);

                ctrl.Connect(_device.Tcp());
                Assert.True(ctrl.IsConnected);
            }
        }

        [Fact]
        public void IdentifiesAndReadsIdentityInSessionUntilReset()
        {
            using (var ctrl = Connect(_device.Tcp()))
            {
                Assert.Equal(KFlashDevice.SerialNo, ctrl.IdentifyAndReset(true));
                ctrl.InitiateSession(KFlashDevice.SerialNo, "1234");
                Assert.True(ctrl.SessionOK);
                Assert.Equal((KFlashDevice.HwCode, KFlashDevice.FwVersion), ctrl.ReadIdentity(true));

                ctrl.IdentifyAndReset(false);
                Assert.False(ctrl.SessionOK);
                var e = Assert.Throws<CD.InvalidAnswerException>(() => ctrl.ReadIdentity(true));
                Assert.Equal(0x41u, e.CtrlWord);
            }
        }

        [Fact]
        public void WrongPasswordIsRefusedWithCtrlWord0x40()
        {
            using (var ctrl = Connect(_device.Tcp()))
            {
                uint serialNo = ctrl.IdentifyAndReset(true);
                var e = Assert.Throws<CD.InvalidAnswerException>(() => ctrl.InitiateSession(serialNo, "4321"));
                Assert.Equal(0x40u, e.CtrlWord);
                Assert.False(ctrl.SessionOK);
            }
        }

        [Fact]
        public void DownloadsReadsCrcBackAndStoresWithTimestamp()
        {
            (uint[] image, uint crc) = BuildImage(100);
            using (var ctrl = Connect(_device.Tcp()))
            {
                OpenSession(ctrl);
                var progress = new LastProgress();
                ctrl.DownloadSafeFile(image, progress, CancellationToken.None);
                Assert.Equal(image.Length, progress.Value);

                Assert.Equal(crc, ctrl.ReadCRC((uint)image.Length, CrcOffset, progress, CancellationToken.None));
                long before = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
                ctrl.SafeFileStore();
                ctrl.IdentifyAndReset(false);

                long timestamp = ctrl.ReadTimeStamp();
                Assert.InRange(timestamp, before - 1, DateTimeOffset.UtcNow.ToUnixTimeSeconds() + 1);
            }
        }

        [Fact]
        public void UploadsTheStoredImageThatDecrypterAccepts()
        {
            (uint[] image, uint _) = BuildImage(300);
            using (var ctrl = Connect(_device.Tcp()))
            {
                DownloadAndStore(ctrl, image);
                OpenSession(ctrl);
                var progress = new LastProgress();
                uint[] uploaded = ctrl.UploadSafeFile((uint)image.Length, progress, CancellationToken.None);
                Assert.Equal(image.Length, progress.Value);

                var decrypter = new Decrypter.Decrypter();
                decrypter.LoadFromBuf(uploaded);
                Assert.Equal(300u, decrypter.Validate(PreConfigCRC, CrcOffset).stringA[0]);
            }
        }

        [Fact]
        public void CanceledDownloadStopsBeforeTheFirstTelegram()
        {
            using (var ctrl = Connect(_device.Tcp()))
            {
                OpenSession(ctrl);
                var progress = new LastProgress();
                Assert.Throws<OperationCanceledException>(() =>
                    ctrl.DownloadSafeFile(BuildImage(1).image, progress, new CancellationToken(true)));
                Assert.Equal(0, progress.Value);
            }
        }

        [Fact]
        public void DisconnectEndsTheLink()
        {
            using (var ctrl = Connect(_device.Tcp()))
            {
                OpenSession(ctrl);
                ctrl.Disconnect();
                Assert.False(ctrl.IsConnected);
                Assert.False(ctrl.SessionOK);
                Assert.Throws<InvalidOperationException>(() => ctrl.ReadTimeStamp());
            }
        }

        [Fact]
        public void PingReportsTheDeviceGoingAway()
        {
            using (var changed = new ManualResetEventSlim())
            using (var device = new KFlashDevice())
            using (var ctrl = Connect(device.Tcp()))
            {
                ctrl.PingStateChanged += (s, e) => changed.Set();
                device.Kill();
                Assert.True(changed.Wait(20000));
                Assert.False(ctrl.IsPingOK);
                Assert.True(ctrl.IsConnected);
            }
        }
    }
}
