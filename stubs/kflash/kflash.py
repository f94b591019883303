#!/usr/bin/env python3
"""KFlash stand-in: a plain replacement for the KFlash UABus gateway and the safety module behind
it, for 001_SafetyGUI's ControlData (through 008_FileHandling's connections). It is not the
device; it serves loopback and a pseudo-terminal only and ends by itself after --time-limit.

Transports: TCP on <host>:17221, TLS on <host>:17222 (a self-signed certificate for <host> is
made with the openssl CLI at start; --cert PATH writes it out for the client to trust), and
with --serial PATH the serial framing on a pseudo-terminal whose slave is linked at PATH (name
it COM..., clients need the ptyshim).
The client's ports are fixed, so parallel runs use different loopback hosts (--host 127.x.y.z).
Prints "kflash ready <host>" when it listens.

UABus frames as FileHandling's BaseUABusConnection builds them (little-endian): header
CANSubAdr u8, frameCount u16, numBytes u8 (frame length - 4), frameType u16; login/logout
(checks --user/--login-password), unsafe object read, safe data write/read, error footers
(size u8 = 4, code u32). Serial: address byte + frame + CRC-16/CCITT-FALSE over both.

Unsafe objects, subindex 0: 0x1000 hardware code, 0x1001 firmware version
(major << 24 | minor << 16), 0x1003 timestamp of the last store (Unix seconds, 0 = never).

Safe telegram (40 bytes, written by SafeDataWrite, answered by the next SafeDataRead), ten
UInt32 LE: w0 control word, w1 serial number, w2 word offset, w3 word count (0..5), w4..w8
data, w9 = crc32_e (Crypter) chained from 0 over w0..w8. The answer has the same layout, w0
echoes the control word (+0x80 when refused), w1 = the device's serial number, w2/w3 echoed.
  0x10 identify and reset (w2 = 1 identify, 0 end session): ends the session, the work image
       is reloaded from the stored one. Accepted with any w1.
  0x40 initiate session: w1 must be the serial number, w4 the password word.
  0x41 safe identity: answer w4 hardware code, w5 firmware version.
  0x42 / 0x43 write / read w3 words of the work image at w2.
  0x44 store: the written image (2n words) must hold ~A[i] in B[i]; it becomes the stored image,
       the timestamp is set, and the password word is taken from it at --password-offset.
Commands other than 0x10 and 0x40 need a session and w1 = the serial number.
"""
import argparse, atexit, binascii, os, shutil, signal, socket, ssl, struct, subprocess
import sys, tempfile, threading, time, tty, zlib

LOGIN_REQ, LOGIN_RESP, LOGIN_ERR = 0x3001, 0x3010, 0x3011
LOGOUT_REQ, LOGOUT_RESP = 0x3009, 0x3090
WRITE_REQ, WRITE_RESP, WRITE_ERR = 0x5001, 0x5010, 0x5011
READ_REQ, READ_RESP, READ_ERR = 0x5002, 0x5020, 0x5021
OBJ_REQ, OBJ_RESP, OBJ_ERR = 0x5003, 0x5030, 0x5031
WRONG_LOGIN, LOGIN_FIRST = 0x15000001, 0x15000002
NO_OBJECT, GENERAL_ERROR = 0x06020000, 0x08000000
IMAGE_WORDS = 16384
MASK = 0xFFFFFFFF


def telegram_crc(words):
    # crc32_e feeds each word most significant byte first into the reflected CRC-32
    return zlib.crc32(b"".join(w.to_bytes(4, "big") for w in words[:9]))


class Device:
    def __init__(self, a):
        self.a = a
        self.lock = threading.Lock()
        major, minor = (int(x) for x in a.fw_version.split(".")[:2])
        self.fw = major << 24 | minor << 16
        self.password = a.password
        self.stored, self.timestamp = [], 0
        self.reset()

    def reset(self):
        self.session = False
        self.work = self.stored + [0] * (IMAGE_WORDS - len(self.stored))
        self.written = 0

    def objects(self):
        return {(0x1000, 0): self.a.hw_code, (0x1001, 0): self.fw, (0x1003, 0): self.timestamp}

    def telegram(self, req):
        w = list(struct.unpack("<10I", req))
        ctrl, serial, offset, count, data = w[0], w[1], w[2], w[3], w[4:9]
        ans = [ctrl, self.a.serial_number, offset, count, 0, 0, 0, 0, 0]
        ok = telegram_crc(w) == w[9]
        with self.lock:
            if ok and ctrl == 0x10:
                self.reset()
            elif not ok or serial != self.a.serial_number or (ctrl != 0x40 and not self.session):
                ok = False
            elif ctrl == 0x40:
                ok = self.session = data[0] == self.password
            elif ctrl == 0x41:
                ans[4:6] = [self.a.hw_code, self.fw]
            elif ctrl in (0x42, 0x43):
                ok = count <= 5 and offset + count <= IMAGE_WORDS
                if ok and ctrl == 0x42:
                    self.work[offset:offset + count] = data[:count]
                    self.written = max(self.written, offset + count)
                elif ok:
                    ans[4:4 + count] = self.work[offset:offset + count]
            elif ctrl == 0x44:
                n = self.written // 2
                ok = n > 0 and self.written % 2 == 0 and \
                    all(self.work[n + i] == ~self.work[i] & MASK for i in range(n))
                if ok:
                    self.stored, self.timestamp = self.work[:self.written], int(time.time())
                    if self.a.password_offset is not None:
                        self.password = self.stored[self.a.password_offset]
            else:
                ok = False
        if not ok:
            ans[0] = ctrl | 0x80
        return struct.pack("<10I", *ans, telegram_crc(ans))


class Link:
    """One client's UABus state: logged in or not, and the answer waiting for SafeDataRead."""

    def __init__(self, device):
        self.device, self.logged, self.pending = device, False, None

    def handle(self, frame):
        can, count, _, ftype = struct.unpack_from("<BHBH", frame)
        body, a = frame[6:], self.device.a

        def answer(t, payload=b""):
            return struct.pack("<BHBH", can, count, 2 + len(payload), t) + payload

        def error(t, code):
            return answer(t, struct.pack("<BI", 4, code))

        if ftype == LOGIN_REQ:
            ulen = body[0]
            user, pwd = body[1:1 + ulen], body[2 + ulen:2 + ulen + body[1 + ulen]]
            self.logged = user == a.user.encode() and pwd == a.login_password.encode()
            if not self.logged:
                return error(LOGIN_ERR, WRONG_LOGIN)
            return answer(LOGIN_RESP, bytes([ulen]) + user)
        if ftype == LOGOUT_REQ:
            self.logged = False
            return answer(LOGOUT_RESP, bytes([len(a.user)]) + a.user.encode())
        if ftype == OBJ_REQ:
            index, sub = struct.unpack_from("<HB", body)
            value = self.device.objects().get((index, sub))
            if not self.logged or value is None:
                return error(OBJ_ERR, NO_OBJECT if self.logged else LOGIN_FIRST)
            return answer(OBJ_RESP, struct.pack("<HBBI", index, sub, 4, value))
        if ftype == WRITE_REQ:
            if not self.logged:
                return error(WRITE_ERR, LOGIN_FIRST)
            self.pending = self.device.telegram(body[:40])
            return answer(WRITE_RESP)
        if ftype == READ_REQ:
            if not self.logged or self.pending is None:
                return error(READ_ERR, GENERAL_ERROR if self.logged else LOGIN_FIRST)
            data, self.pending = self.pending, None
            return answer(READ_RESP, data)
        return None


def serve_stream(device, recv, send):
    """TCP/TLS framing: the bare frames."""
    link = Link(device)
    while True:
        head = recv(6)
        frame = head + recv(head[3] - 2)
        out = link.handle(frame)
        if out is None:
            return
        send(out)


def serve_client(device, sock, ctx):
    try:
        if ctx:
            sock = ctx.wrap_socket(sock, server_side=True)

        def recv(n):
            buf = b""
            while len(buf) < n:
                chunk = sock.recv(n - len(buf))
                if not chunk:
                    raise EOFError
                buf += chunk
            return buf
        serve_stream(device, recv, sock.sendall)
    except (EOFError, OSError, ssl.SSLError):
        pass
    finally:
        sock.close()


def listen(device, host, port, ctx):
    srv = socket.socket()
    srv.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    srv.bind((host, port))
    srv.listen(4)

    def loop():
        while True:
            sock, _ = srv.accept()
            threading.Thread(target=serve_client, args=(device, sock, ctx), daemon=True).start()
    threading.Thread(target=loop, daemon=True).start()


def tls_context(host, cert_out):
    ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    with tempfile.TemporaryDirectory(prefix="kflash") as folder:
        cert, key = os.path.join(folder, "cert.pem"), os.path.join(folder, "key.pem")
        subprocess.run(["openssl", "req", "-x509", "-newkey", "rsa:2048", "-nodes", "-days", "2",
                        "-keyout", key, "-out", cert, "-subj", "/CN=" + host,
                        "-addext", "subjectAltName=DNS:%s,IP:%s" % (host, host)],
                       check=True, capture_output=True)
        ctx.load_cert_chain(cert, key)
        if cert_out:
            shutil.copyfile(cert, cert_out)
    return ctx


def serve_serial(device, path):
    """Serial framing on a pseudo-terminal: 0xFF + frame + CRC-16 in, 0x01 + frame + CRC-16 out."""
    master, slave = os.openpty()
    tty.setraw(slave)
    if os.path.lexists(path):
        os.remove(path)
    os.symlink(os.ttyname(slave), path)
    atexit.register(os.remove, path)
    pending = bytearray()

    def recv(n):
        while len(pending) < n:
            pending.extend(os.read(master, 4096))
        out = bytes(pending[:n])
        del pending[:n]
        return out

    def loop():
        link = Link(device)
        while True:
            if recv(1) != b"\xff":
                continue
            head = recv(6)
            frame = head + recv(head[3] - 2)
            crc = struct.unpack("<H", recv(2))[0]
            if binascii.crc_hqx(b"\xff" + frame, 0xFFFF) != crc:
                pending.clear()
                continue
            out = link.handle(frame)
            if out is not None:
                out = b"\x01" + out
                os.write(master, out + struct.pack("<H", binascii.crc_hqx(out, 0xFFFF)))
    threading.Thread(target=loop, daemon=True).start()


def main():
    p = argparse.ArgumentParser(description="KFlash safety device stand-in (see the top of this file)")
    p.add_argument("--host", default="127.0.0.1", help="loopback address to listen on")
    p.add_argument("--serial", metavar="PATH", help="also serve a pty linked at PATH")
    p.add_argument("--user", default="admin", help="KFlash login user")
    p.add_argument("--login-password", default="admin", help="KFlash login password")
    p.add_argument("--serial-number", type=int, default=12345678)
    p.add_argument("--hw-code", type=int, default=1, help="catalog module code (decimal)")
    p.add_argument("--fw-version", default="1.0", help="catalog module version major.minor")
    p.add_argument("--password", type=int, default=0, help="session password word")
    p.add_argument("--password-offset", type=int, help="word offset of the password in a stored image")
    p.add_argument("--time-limit", type=float, default=600, help="seconds until it ends")
    p.add_argument("--cert", metavar="PATH", help="write the TLS certificate (PEM) to PATH")
    a = p.parse_args()
    if not a.host.startswith("127."):
        sys.exit("kflash: loopback hosts only")
    device = Device(a)
    listen(device, a.host, 17221, None)
    listen(device, a.host, 17222, tls_context(a.host, a.cert))
    if a.serial:
        serve_serial(device, a.serial)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    print("kflash ready", a.host, flush=True)
    time.sleep(a.time_limit)


if __name__ == "__main__":
    main()
