#!/usr/bin/env python3
"""Stand-in for the network modules that 002_PriviZa finds and sets up (DorviMex's CPriviZa_t).

One UDP socket on port 17220 stands for one or more modules, each with its own state (MAC, IP,
mask, gateway, DNS, hostname, DHCP, device name, device type, module type, serial number). It
answers the requests as CPriviZa_t encodes them: a header [opcode, field count, 0, 0], then fields
[type u16 BE][length u16 BE][data], integers big-endian.
  search (op 1, field 10 = transaction id): every module answers with all its fields;
  wink (op 7, fields 10, 9 = MAC, 8): the module with that MAC answers (and says so on stdout);
  set-IP (op 3, fields 9, 10, 1 IP, 2 mask, 4 gateway, 3 DNS, 6 hostname, 5 DHCP): the module with
  that MAC takes the values and answers with its new state.
An answer has opcode + 1, echoes the transaction id and goes by unicast to the sender. The program
ends by itself after --time-limit seconds.

  python3 stubs/netmodule/netmodule.py --module MAC,IP[,name[,device type[,module type]]] ...
"""
import argparse
import socket
import struct
import time

ap = argparse.ArgumentParser(description=__doc__.split('\n')[0])
ap.add_argument('--bind', default='0.0.0.0')
ap.add_argument('--port', type=int, default=17220)
ap.add_argument('--module', action='append', required=True,
                help='MAC,IP[,name[,device type[,module type]]], e.g. 02:00:00:00:00:01,10.77.0.2,Axis-1')
ap.add_argument('--repeat', type=int, default=1, help='send each answer this many times')
ap.add_argument('--time-limit', type=float, default=600)
args = ap.parse_args()

modules = []
for n, spec in enumerate(args.module):
    p = spec.split(',') + [''] * 5
    modules.append(dict(mac=bytes.fromhex(p[0].replace(':', '')), ip=p[1], mask='255.255.255.0',
                        gateway='0.0.0.0', dns='0.0.0.0', hostname='module%d' % (n + 1), dhcp=0,
                        name=p[2] or 'Axis-%d' % (n + 1), devclass=p[3] or 'Dratarel',
                        modtype=int(p[4] or 101), serial='SN%04d' % (n + 1)))


def field(ftype, data):
    return struct.pack('>HH', ftype, len(data)) + data


def fields(packet):
    """Type -> data of each field of a request (a later field of a type wins)."""
    out, i = {}, 4
    for _ in range(packet[1]):
        ftype, length = struct.unpack('>HH', packet[i:i + 4])
        out[ftype] = packet[i + 4:i + 4 + length]
        i += 4 + length
    return out


def answer(op, tid, m):
    f = [field(10, tid), field(9, m['mac']), field(1, socket.inet_aton(m['ip'])),
         field(2, socket.inet_aton(m['mask'])), field(4, socket.inet_aton(m['gateway'])),
         field(3, socket.inet_aton(m['dns'])), field(6, m['hostname'].encode('latin-1')),
         field(5, bytes([m['dhcp']])), field(7, m['name'].encode('latin-1')),
         field(7, m['devclass'].encode('latin-1')), field(8, struct.pack('>I', m['modtype'])),
         field(12, m['serial'].encode('latin-1'))]
    return bytes([op + 1, len(f), 0, 0]) + b''.join(f)


sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
sock.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
sock.bind((args.bind, args.port))
sock.settimeout(0.2)
print('netmodule: %d module(s) on %s:%d' % (len(modules), args.bind, args.port), flush=True)
end = time.time() + args.time_limit
while time.time() < end:
    try:
        packet, sender = sock.recvfrom(2048)
        op, req = packet[0], fields(packet)
    except (socket.timeout, IndexError, struct.error):
        continue
    for m in modules:
        if op in (3, 7) and req.get(9) != m['mac']:
            continue
        if op == 7:
            print('wink %s' % m['mac'].hex(':'), flush=True)
        elif op == 3:
            m.update(ip=socket.inet_ntoa(req[1]), mask=socket.inet_ntoa(req[2]),
                     gateway=socket.inet_ntoa(req[4]), dns=socket.inet_ntoa(req[3]),
                     hostname=req[6].decode('latin-1'), dhcp=req[5][0])
        elif op != 1:
            continue
        for _ in range(args.repeat):
            sock.sendto(answer(op, req.get(10, bytes(4)), m), sender)
