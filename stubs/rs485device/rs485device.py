#!/usr/bin/env python3
"""Stand-in for the RS485 drive device (inverter or its bootloader) that DorviMex's
cConnectionDratarel and DratarelUpdate talk to. It is a plain test double, not the firmware.

It owns a pseudo-terminal, links the slave end as --link (a name starting with COM, e.g.
/tmp/x/COM5, which Mono's SerialPort opens as a path; Mono needs stubs/bin/libptyshim.so
preloaded), prints the link on stdout when ready, and answers UABus frames as cProtokollUABus
builds and parses them:
  [0] address [1] sysbus (length high byte in the extended fn 8 frames of groups 4 and 7)
  [2..3] frame count LE [4] length = bytes from [5] to the CRC [5] function [6] group
  payload, CRC-16/CCITT (0x1021, start 0xFFFF) over all before it, low byte first.
A reply echoes the request's frame count; its function is the request's shifted up a nibble
(ACK), plus 1 for a NAK with payload [4][error code u32 LE] (OD NAKs: [index][sub][4][code]);
a request it does not serve gets the generic NAK, frame type 0xFFFF.
State: users and login, object dictionary (RAM and permanent values, defaults; 0x3908.0x13 =
u32 0x1000 and 0x3908.0x14 = 0 always exist), a version record per device type, ping blocks,
a file store, a flash image per device id. Object writes, commands, files and programming need
a login (else NAK 0x15000002); a reset (also programming command 3) logs out and brings the
RAM values back to the permanent ones.
Bootloader mode (--bootloader): after a login attempt it sends the start message (0x0706,
75 bytes: [0][0][64-byte record of type 0x40]) every 0.5 s until the start order (fn 0x60,
group 7) arrives; until then every request, and after it every one outside group 7, gets the generic
NAK with the pending code 0x08000022; programming needs no login there.
After a programming start for a device in --erase-dev it sends flash-erased (0x0707) every
0.5 s until the next request. Uploaded files and flash images (Intel HEX, flash<dev>.hex) are
written to --store. It ends by itself after --time-limit seconds.
"""
import argparse, binascii, os, select, signal, sys, time, tty

E_PENDING, E_GENERAL = 0x08000022, 0x7FFFFFFF
E_WRONGLOGIN, E_LOGINFIRST, E_OBJUNKNOWN = 0x15000001, 0x15000002, 0x06020000


def crc16(data, crc=0xFFFF):
    return binascii.crc_hqx(data, crc)


def u16(v):
    return (v & 0xFFFF).to_bytes(2, 'little')


def u32(v):
    return (v & 0xFFFFFFFF).to_bytes(4, 'little')


def le(b):
    return int.from_bytes(b, 'little')


def record(spec):
    """A 64-byte version record: 128 hex digits, or MAJOR.MINOR.BUILD[:SWTYPE[:PARTNO]]."""
    if len(spec) == 128:
        return bytes.fromhex(spec)
    ver, _, rest = spec.partition(':')
    sw, _, part = rest.partition(':')
    major, minor, build = (int(x) for x in ver.split('.'))
    r = bytearray(64)
    r[0:4] = u16(build) + bytes([minor, major])
    r[12:12 + len(part[:20])] = part[:20].encode()
    r[32:36] = u32(int(sw or '0', 0))
    return bytes(r)


def hex_file(img):
    """Intel HEX text of {address: byte}, 16 bytes a record, an 04 record per 64 KiB segment."""
    def rec(kind, addr, data):
        b = bytes([len(data), addr >> 8 & 0xFF, addr & 0xFF, kind]) + data
        return ':' + (b + bytes([-sum(b) & 0xFF])).hex().upper()
    out, upper, addrs, i = [], -1, sorted(img), 0
    while i < len(addrs):
        a, n = addrs[i], 1
        while n < 16 and i + n < len(addrs) and addrs[i + n] == a + n and (a + n) & 0xFFFF:
            n += 1
        if a >> 16 != upper:
            upper = a >> 16
            out.append(rec(4, 0, upper.to_bytes(2, 'big')))
        out.append(rec(0, a & 0xFFFF, bytes(img[a + k] for k in range(n))))
        i += n
    return '\n'.join(out + [':00000001FF', ''])


class Nak(Exception):
    def __init__(self, code, generic=False, prefix=b''):
        super().__init__(code)
        self.code, self.generic, self.prefix = code, generic, prefix


class Device:
    def __init__(self, a):
        self.a, self.address, self.bootloader = a, a.address, a.bootloader
        self.users = dict(u.split(':', 1) for u in a.user or ['Admin:admin'])
        self.user = None
        # The bootloader's software type is a boot code (0xDEAD33B0); the CBO application's is
        # the same without the two bootloader bits 18 and 28 (cVersioninfo eUA_CBO_Bootloader18/28).
        self.versions = {0: record('1.00.0001:0xCEA933B0:CBO'), 1: record('1.00.0001:0:BDM'),
                         0x40: record('1.00.0001:0xDEAD33B0:BL')}
        for v in a.version:
            t, _, spec = v.partition('=')
            self.versions[int(t, 0)] = record(spec)
        self.od_default = {(0x3908, 0x13): u32(0x1000), (0x3908, 0x14): u32(0)}
        for o in a.od:
            key, _, value = o.partition('=')
            idx, _, sub = key.partition('.')
            self.od_default[(int(idx, 0), int(sub, 0))] = bytes.fromhex(value)
        self.od_perm = dict(self.od_default)
        self.od = dict(self.od_perm)
        self.files, self.open_file, self.last_file = {}, None, None
        self.flash, self.prog_crc = {}, {}
        self.repeat = None  # (kind, next time) of the indication sent over and over
        self.started = False  # the bootloader got its start order
        self.count = 0
        self.handlers = {
            (0x01, 0x30): self.login, (0x09, 0x30): self.logout, (0x08, 0x30): self.whoami,
            (0x01, 0x01): self.ping, (0x02, 0x01): self.version,
            (0x01, 0x03): self.od_read, (0x02, 0x02): self.od_write, (0x02, 0x03): self.od_write,
            (0x0A, 0x02): self.od_write_all, (0x0A, 0x03): self.od_write_all,
            (0x01, 0x04): self.reset, (0x02, 0x04): self.set_default, (0x0C, 0x04): self.fault_reset,
            (0x07, 0x04): self.file_open, (0x08, 0x04): self.file_write, (0x09, 0x04): self.file_close,
            (0x01, 0x07): self.prog_cmd, (0x02, 0x07): self.block, (0x08, 0x07): self.block,
            (0x03, 0x07): self.finish,
        }

    # --- wire ---
    def send(self, fn, grp, payload, count, bad_crc=False):
        f = bytearray([self.address, 0, count & 0xFF, count >> 8 & 0xFF, len(payload) + 2, fn, grp]) + payload
        f += u16(crc16(f) ^ (0xFFFF if bad_crc else 0))
        os.write(self.fd, f)

    def indicate(self, fn, payload):
        self.count = (self.count + 1) % 1024
        self.send(fn, 0x07, payload, self.count)

    def frames(self, buf):
        while len(buf) >= 7:
            lengths = [buf[4]]
            if buf[5] == 0x08 and buf[6] in (0x04, 0x07):
                lengths.insert(0, buf[1] << 8 | buf[4])
            more = False
            for n in lengths:
                if len(buf) < n + 7:
                    more = True
                elif crc16(buf[:n + 5]) == le(buf[n + 5:n + 7]):
                    yield bytes(buf[:n + 7])
                    del buf[:n + 7]
                    break
            else:
                if more:
                    return
                del buf[0]

    def handle(self, f):
        if f[0] not in (self.address, 0xFF):
            return
        fn, grp, count = f[5], f[6], le(f[2:4])
        if self.repeat and self.repeat[0] == 'erase':
            self.repeat = None
        if (fn, grp) == (0x60, 0x07):  # start order: [dev][4][command u32], no answer
            if self.repeat and self.repeat[0] == 'ready':
                self.repeat = None
            self.started = True
            return
        bad = (fn | grp << 8) in self.a.bad_crc
        try:
            if self.bootloader and (grp != 0x07 or not self.started):
                if (fn, grp) == (0x01, 0x30):
                    self.repeat = ('ready', time.time() + 0.3)
                raise Nak(E_PENDING, generic=True)
            handler = self.handlers.get((fn, grp))
            if handler is None:
                raise Nak(E_GENERAL, generic=True)
            if (fn | grp << 8) in self.a.nak:
                raise Nak(self.a.nak[fn | grp << 8])
            self.send(fn << 4, grp, handler(f), count, bad)
        except Nak as e:
            if e.generic:
                self.send(0xFF, 0xFF, b'\x04' + u32(e.code), count, bad)
            else:
                self.send(fn << 4 | 1, grp, e.prefix + b'\x04' + u32(e.code), count, bad)

    # --- user management ---
    def need_login(self, prefix=b''):
        if self.user is None and not self.bootloader:
            raise Nak(E_LOGINFIRST, prefix=prefix)

    def login(self, f):
        n = f[7]
        user, pw = f[8:8 + n].decode('latin-1'), f[9 + n:9 + n + f[8 + n]].decode('latin-1')
        if self.users.get(user) != pw:
            raise Nak(E_WRONGLOGIN)
        self.user = user
        return bytes([n]) + f[8:8 + n]

    def logout(self, f):
        self.user = None
        return b''

    def whoami(self, f):
        self.need_login()
        return bytes([len(self.user)]) + self.user.encode('latin-1')

    # --- identity ---
    def ping(self, f):
        def block(nr, dtype, data):
            return bytes([nr]) + u32(dtype) + bytes([len(data)]) + data
        return (b'\x03' + block(0, 0x60007, u32(self.a.device_id)) + block(1, 0x7FFFF, self.a.serial.encode())
                + block(2, 0x7FFFF, self.a.part.encode()))

    def version(self, f):
        if le(f[7:11]) not in self.versions:
            raise Nak(E_OBJUNKNOWN)
        return self.versions[le(f[7:11])]

    # --- object dictionary; group 2 writes the permanent value as well ---
    def od_read(self, f):
        key = (le(f[7:9]), f[9])
        if key not in self.od:
            raise Nak(E_OBJUNKNOWN, prefix=f[7:10])
        return f[7:10] + bytes([len(self.od[key])]) + self.od[key]

    def store_object(self, key, value, permanent):
        self.od[key] = value
        if permanent:
            self.od_perm[key] = value

    def od_write(self, f):
        key = (le(f[7:9]), f[9])
        self.need_login(f[7:10])
        if key not in self.od:
            raise Nak(E_OBJUNKNOWN, prefix=f[7:10])
        self.store_object(key, f[11:11 + f[10]], f[6] == 0x02)
        return f[7:10]

    def od_write_all(self, f):
        """The values fill the object's subindexes in order, each as long as its value."""
        index, values = le(f[7:9]), f[10:10 + f[9]]
        self.need_login(f[7:9] + b'\x00')
        subs = sorted(s for (i, s) in self.od if i == index)
        if not subs or sum(len(self.od[(index, s)]) for s in subs) != len(values):
            raise Nak(E_OBJUNKNOWN, prefix=f[7:9] + b'\x00')
        for s in subs:
            n = len(self.od[(index, s)])
            self.store_object((index, s), values[:n], f[6] == 0x02)
            values = values[n:]
        return f[7:9]

    # --- commands ---
    def reboot(self):
        """What a reset does: logged out, RAM values back to the permanent ones, open work dropped."""
        self.user, self.open_file, self.prog_crc = None, None, {}
        self.od = dict(self.od_perm)

    def reset(self, f):
        self.need_login()
        self.reboot()
        return b''

    def set_default(self, f):
        self.need_login()
        if le(f[7:9]):
            self.od_perm = dict(self.od_default)
            self.od = dict(self.od_default)
        return b''

    def fault_reset(self, f):
        self.need_login()
        return bytes([f[7]])

    # --- file store (indirect update) ---
    def file_open(self, f):
        self.need_login()
        n = f[7]
        self.open_file = (f[8:8 + n].decode('latin-1'), bytearray(le(f[8 + n:12 + n])))
        return b''

    def file_write(self, f):
        self.need_login()
        if self.open_file is None:
            raise Nak(E_PENDING)
        if len(f) == 14 + f[11]:  # [pos u32][count][data]
            data = f[12:12 + f[11]]
        else:                    # extended: [pos u32][count u16][0][data]
            data = f[14:14 + le(f[11:13])]
        pos, content = le(f[7:11]), self.open_file[1]
        content[pos:pos + len(data)] = data
        return b''

    def file_close(self, f):
        self.need_login()
        if self.open_file is None:
            raise Nak(E_PENDING)
        name, content = self.open_file
        self.open_file = None
        if crc16(content, 0) != le(f[7:9]):
            raise Nak(E_GENERAL)
        self.files[name], self.last_file = bytes(content), name
        if self.a.store:
            with open(os.path.join(self.a.store, name), 'wb') as out:
                out.write(content)
        return b''

    # --- programming ---
    def save_flash(self, dev):
        if self.a.store:
            with open(os.path.join(self.a.store, 'flash%d.hex' % dev), 'w') as out:
                out.write(hex_file(self.flash[dev]))

    def prog_cmd(self, f):
        """[dev][4][command][array index]: 0 start direct, 1 flash the last uploaded file
        (records of address u32 + 128 bytes), 2 end, 3 end and reset (leaves the bootloader)."""
        self.need_login()
        dev, cmd = f[7], f[9]
        if cmd == 0:
            self.flash[dev], self.prog_crc[dev] = {}, 0xFFFF
            if dev in self.a.erase_dev:
                self.repeat = ('erase', time.time() + 0.5)
            return bytes([dev, 4]) + u32(self.a.block_length)
        if cmd == 1:
            if self.last_file is None:
                raise Nak(E_PENDING)
            data, img = self.files[self.last_file], {}
            for p in range(0, len(data) - 131, 132):
                img.update(zip(range(le(data[p:p + 4]), le(data[p:p + 4]) + 128), data[p + 4:p + 132]))
            self.flash[dev] = img
            self.save_flash(dev)
        elif cmd == 3:
            self.reboot()
            self.bootloader = False
        return bytes([dev, 0])

    def block(self, f):
        self.need_login()
        dev = f[7]
        if dev not in self.prog_crc:
            raise Nak(E_PENDING)
        data = f[13:13 + f[12]] if f[5] == 0x02 else f[14:14 + le(f[12:14])]
        address = le(f[8:12])
        self.flash[dev].update(zip(range(address, address + len(data)), data))
        self.prog_crc[dev] = crc16(data, self.prog_crc[dev])
        return b''

    def finish(self, f):
        self.need_login()
        dev = f[7]
        if dev not in self.prog_crc:
            raise Nak(E_PENDING)
        if self.prog_crc.pop(dev) != le(f[9:13]):
            raise Nak(E_GENERAL)
        self.save_flash(dev)
        return bytes([dev])

    # --- main loop ---
    def run(self):
        self.fd, slave = os.openpty()
        tty.setraw(slave)  # the slave stays open here, so the pty survives the client's closes
        if os.path.lexists(self.a.link):
            os.remove(self.a.link)
        os.symlink(os.ttyname(slave), self.a.link)
        print(self.a.link, flush=True)
        end, buf, last = time.time() + self.a.time_limit, bytearray(), 0.0
        try:
            while time.time() < end:
                wake = min(end, self.repeat[1]) if self.repeat else end
                if select.select([self.fd], [], [], max(0.0, min(wake - time.time(), 0.2)))[0]:
                    if time.time() - last > 0.2:
                        buf.clear()  # a frame's bytes never pause that long
                    buf += os.read(self.fd, 4096)
                    last = time.time()
                    for f in self.frames(buf):
                        self.handle(f)
                elif self.repeat and time.time() >= self.repeat[1]:
                    if self.repeat[0] == 'ready':
                        self.indicate(0x06, b'\x00\x00' + self.versions[0x40])
                    else:
                        self.indicate(0x07, b'\x00')
                    self.repeat = (self.repeat[0], time.time() + 0.5)
        finally:
            os.remove(self.a.link)


def main():
    p = argparse.ArgumentParser(description='RS485 UABus device stand-in; see the top of this file.')
    p.add_argument('--link', required=True, help='symlink to create for the pty slave, e.g. /tmp/x/COM5')
    p.add_argument('--time-limit', type=float, default=600, help='seconds until it ends by itself')
    p.add_argument('--address', type=lambda s: int(s, 0), default=1, help='bus address (it also answers 0xFF)')
    p.add_argument('--user', action='append', help='NAME:PASSWORD (default Admin:admin)')
    p.add_argument('--version', action='append', default=[],
                   help='TYPE=M.mm.bbbb[:SWTYPE[:PARTNO]] or TYPE=<128 hex digits>; 0 CBO, 1 BDM, 0x40 bootloader')
    p.add_argument('--od', action='append', default=[], help='INDEX.SUB=HEXBYTES, an object and its default value')
    p.add_argument('--serial', default='SN000001')
    p.add_argument('--part', default='PN-DRIVE-1')
    p.add_argument('--device-id', type=lambda s: int(s, 0), default=1)
    p.add_argument('--bootloader', action='store_true', help='start in the bootloader')
    p.add_argument('--block-length', type=int, default=128, help='block length a programming start answers')
    p.add_argument('--erase-dev', type=int, action='append', default=None, help='device ids with an erase indication (default 0)')
    p.add_argument('--bad-crc', type=lambda s: int(s, 0), action='append', default=[],
                   help='request frame type (function | group << 8, e.g. 0x0101 ping) whose answers get a wrong CRC')
    p.add_argument('--nak', action='append', default=[],
                   help='TYPE=CODE: requests of frame type TYPE (as --bad-crc) get a NAK with CODE')
    p.add_argument('--store', help='folder for uploaded files and flash<dev>.hex images')
    a = p.parse_args()
    a.nak = {int(t, 0): int(c, 0) for t, _, c in (n.partition('=') for n in a.nak)}
    a.erase_dev = [0] if a.erase_dev is None else a.erase_dev
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    Device(a).run()


if __name__ == '__main__':
    sys.exit(main())
