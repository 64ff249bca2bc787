#!/usr/bin/env python3
"""Stand-in for the electricity meter behind the optical probe, for this project's tests and runs.

It opens a pseudo-terminal, links its slave under the port name the program opens (Mono's SerialPort opens
"COM<n>" as a path relative to the working directory) and answers on the master side like an IEC 62056-21
meter whose memory comes from an image file (see meter.img); writes change the copy in memory, never the
file. It keeps the pty's slave open itself, so the client may close and reopen the port at will; it serves
sign-on after sign-on until stopped. Standard library only. Mono needs ttyshim.so (LD_PRELOAD) to open a pty.

  python3 stubs/meter/meter.py --port COM1 --dir <program's working dir> --image stubs/meter/meter.img
          [--password-level1 PW] [--password-level2 PW] [--password-level3 PW] [--password-level4 PW]
          [--password-pa PW] [--reaction-ms 300] [--busy-ms 300]

THE EXCHANGE (-> client to meter, <- meter to client; <x> control bytes; BCC = XOR of every byte after the
first, up to and including ETX/EOT; hex data upper case; the meter never echoes)
 Sign-on (accepted in any state; it starts a new session):
  -> /?!<CR><LF>  (or /?addr!<CR><LF>)    <- after reaction-ms: the image's ident + <CR><LF>, e.g. /LGZ5...
  -> <ACK>0ZY<CR><LF>  option select, Z = baud character (any), Y = '1' programming, '0' data read-out
     (any other Y counts as '1'). The meter "switches" to Z (nothing to do on a pty); the client switches
     its port after sending this; the meter answers after reaction-ms, once the client's switch is over:
     Y=1: <- <SOH>P0<STX>(seed)<ETX>BCC   seed = 8 hex digits, new each session unless the image fixes one
     Y=0: <- <STX>OBIS(value*unit)<CR><LF>...!<CR><LF><ETX>BCC   the read-out block; the session ends.
  An SOH telegram without option select is served too (programming mode assumed).
 Passwords (the BCC of a P telegram is NOT checked: the client may send a random one; the password is
 compared upper-cased; a level without a password refuses everything):
  -> <SOH>P1<STX>(pw)<ETX>BCC   level 1 (GetP1, GetRLCP1: the user's flag password, 8 characters)
  -> <SOH>P2<STX>(pw)<ETX>BCC   level 2 (GetP2; GetRLCP2 sends FlagPassword & "0"), or PA access (GetPA,
     GetRLCPA): P2 is IEC's "secured" password, answering the P0 seed. The answer this meter expects is the
     seed itself (this session's), or the PA password when the image or --password-pa sets one.
  -> <SOH>P3<STX>(pw)<ETX>BCC, P4  levels 3 and 4 (GetRLCP3, GetRLCP4, 4 characters)
  -> <SOH>PA<STX>(pw)<ETX>BCC   accepted too, with the PA check only
     <- <ACK> if the password fits, else <NAK>
 Memory (addresses 4, 6 or 8 hex digits; counts hex):
  -> R1 AAAA(LL)        <- <STX>(2*LL hex digits)<ETX>BCC        (no address echoed)
  -> W1 AAAA(hex)       <- <ACK>   bytes stored; read back by R1
  -> R2 AAAA(LL)        <- <STX>(value)<ETX>BCC   the formatted value last written by W2, else the LL bytes
  -> W2 AAAA(value)     <- <ACK>   stored as AAAA's formatted value
  -> E2 AAAA(param)     <- <ACK>   executed (logged); the meter is then busy for busy-ms (see firmware)
  -> R4 AAAA(LL) or R4 AAAA()  (LL empty: 64 bytes)  <- the bytes in blocks of 16:
        <STX>(hex)<EOT>BCC; client <ACK> -> next block, <NAK> -> same block again; last <STX>(hex)<ETX>BCC
  -> NL AAAA(LL)        <- <ACK>   extended mode: sets the pointer, then
  -> R1 02(0001)        <- <STX>02(hex of LL bytes at the pointer)<ETX>BCC
  -> W1 04(0001hex)     <- <ACK>   writes at the pointer (NAK when hex is not LL bytes)
 MPPC (W1 to a command address the image names):  <- <ACK>, then 50 ms later <SOH>W1<STX>AAAA(DATA)<ETX>BCC
  block-read  W1 cmd(AAAA)        DATA = 16 bytes of MPPC memory at AAAA
  block-write W1 cmd(AAAA hex)    the bytes go to MPPC memory at AAAA; DATA = BB
  write REG   W1 cmd(hex)         the bytes go to MPPC memory at REG;  DATA = BB   (AAAA = cmd)
  read REG    W1 cmd(LL)          DATA = LL bytes of MPPC memory at REG          (AAAA = cmd)
 Firmware: a frame that is no telegram above (raw bytes, or an SOH/STX frame with an unknown command) is
  a firmware frame: <- <ACK>, then the meter is busy writing flash for busy-ms and NAKs frames (and E2)
  that come meanwhile, so the client's retry after its 600 ms wait gets the ACK.
 Errors: an SOH/STX frame with a bad BCC <- <NAK> (B0 and P telegrams excepted); a command above with a
  malformed operand (odd or non-hex data, no NL pointer) <- <NAK>.
 Sign-off: -> <SOH>B0<ETX>BCC  <- <NAK> (one byte, so SignOff's wait ends at once); the session ends.
"""
import argparse, os, random, re, select, signal, sys, time, tty

SOH, STX, ETX, EOT, ACK, NAK = 1, 2, 3, 4, 6, 0x15


def bcc(data):
    x = 0
    for b in data:
        x ^= b
    return x


def show(data):
    names = {1: 'SOH', 2: 'STX', 3: 'ETX', 4: 'EOT', 6: 'ACK', 10: 'LF', 13: 'CR', 0x15: 'NAK'}
    return ''.join(chr(b) if 32 <= b < 127 else '<%s>' % names.get(b, '%02X' % b) for b in data)


class Image:
    """The memory image: 'key: value' settings and 'AAAA: hex bytes' memory lines (see meter.img)."""

    def __init__(self, path):
        self.ident, self.seed, self.passwords = '', '', {}
        self.mem, self.mppcmem, self.mppc, self.readout, self.formatted = {}, {}, {}, [], {}
        for n, line in enumerate(open(path, encoding='ascii'), 1):
            line = line.split('#', 1)[0].strip()
            if not line:
                continue
            key, _, value = line.partition(':')
            key, value, words = key.strip(), value.strip(), key.split()
            if re.fullmatch(r'[0-9A-Fa-f]+', key):
                self.store(self.mem, int(key, 16), value)
            elif len(words) == 2 and words[0] == 'mppcmem':
                self.store(self.mppcmem, int(words[1], 16), value)
            elif key == 'ident':
                self.ident = value
            elif key == 'seed':
                self.seed = value
            elif re.fullmatch(r'password[1-4A]', key):
                self.passwords[key[-1]] = value
            elif key == 'mppc':
                cmd, kind, *reg = value.split()
                self.mppc[int(cmd, 16)] = (kind, int(reg[0], 16) if reg else None)
            elif key == 'readout':
                obis, addr, length, *unit = value.split()
                self.readout.append((obis, int(addr, 16), int(length), unit[0] if unit else ''))
            else:
                sys.exit('%s:%d: cannot read %r' % (path, n, line))
        if len(self.ident) < 12 or not self.ident.startswith('/'):
            sys.exit('%s: ident must start with / and hold at least 12 characters' % path)

    @staticmethod
    def store(space, addr, text):
        for i, b in enumerate(bytes.fromhex(text)):
            space[addr + i] = b


class Meter:
    def __init__(self, args):
        self.args, self.img = args, Image(args.image)
        for level in '1234A':
            value = getattr(args, 'password_level' + level if level != 'A' else 'password_pa')
            if value is not None:
                self.img.passwords[level] = value
        self.link = os.path.join(args.dir, args.port)
        self.master = self.slave = None
        self.busy_until = 0.0
        self.new_session()

    def new_session(self):
        self.seed, self.pointer, self.blocks = '', None, []

    # ---- the pty --------------------------------------------------------------------------------
    def open_pty(self):
        for fd in (self.master, self.slave):
            if fd is not None:
                os.close(fd)
        self.master, self.slave = os.openpty()   # the slave stays open here, so a client close is no EOF
        tty.setraw(self.slave)
        if os.path.lexists(self.link):
            os.unlink(self.link)
        os.symlink(os.ttyname(self.slave), self.link)
        self.log('listening on %s -> %s' % (self.link, os.ttyname(self.slave)))

    def log(self, text):
        print(time.strftime('%H:%M:%S ') + text, file=sys.stderr, flush=True)

    def send(self, data, delay_ms=0):
        if delay_ms:
            time.sleep(delay_ms / 1000.0)
        self.log('<- ' + show(data))
        os.write(self.master, data)

    def telegram(self, head, body, end=ETX):
        data = bytes([head]) + body + bytes([end])
        return data + bytes([bcc(data[1:])])

    def run(self):
        self.open_pty()
        buf = b''
        while True:
            ready, _, _ = select.select([self.master], [], [], 0.02 if buf else None)
            if ready:
                try:
                    buf += os.read(self.master, 4096)
                except OSError:
                    self.log('pty closed; opening a new one')
                    self.open_pty()
                    buf = b''
                continue
            while buf:                                   # the line went quiet for 20 ms
                buf = self.handle(buf)

    # ---- requests -------------------------------------------------------------------------------
    def handle(self, buf):
        """Serves the first request in buf and returns the rest."""
        if buf[:1] == b'/':
            end = buf.find(b'\r\n')
            end = len(buf) if end < 0 else end + 2
            self.log('-> ' + show(buf[:end]))
            if re.fullmatch(rb'/\?[^!]*!\r\n', buf[:end]):
                self.new_session()
                self.send(self.img.ident.encode('ascii') + b'\r\n', self.args.reaction_ms)
            return buf[end:]
        if buf[0] == ACK and re.match(rb'\x06[0-9A-Z][0-9A-Z][0-9A-Z]\r\n', buf):
            self.log('-> ' + show(buf[:6]))
            self.option_select(chr(buf[2]), chr(buf[3]))
            return buf[6:]
        if buf[0] in (ACK, NAK):
            self.log('-> ' + show(buf[:1]))
            if self.blocks:
                if buf[0] == ACK:
                    self.blocks.pop(0)
                if self.blocks:
                    self.send(self.blocks[0])
            return buf[1:]
        if buf[0] in (SOH, STX):
            # The first ETX/EOT plus its BCC ends a telegram; a frame holding such a byte inside
            # (firmware) is taken whole when only the whole has a good BCC.
            m = re.search(rb'[\x03\x04].', buf[1:], re.S)
            frame = buf[:m.end() + 1] if m else buf
            if frame != buf and bcc(frame[1:]) != 0 and bcc(buf[1:]) == 0:
                frame = buf
            self.log('-> ' + show(frame))
            self.frame(frame)
            return buf[len(frame):]
        self.log('-> ' + show(buf))
        self.firmware(buf)
        return b''

    def option_select(self, baud, mode):
        self.log('option select: baud character %s, mode %s' % (baud, mode))
        if mode == '0':
            lines = []
            for obis, addr, length, unit in self.img.readout:
                raw = self.read(self.img.mem, addr, length)
                if unit == 'ascii':
                    value = raw.decode('ascii', 'replace').strip('\0 ')
                else:
                    value = raw.hex().upper() + ('*' + unit if unit else '')
                lines.append('%s(%s)\r\n' % (obis, value))
            body = (''.join(lines) + '!\r\n').encode('ascii')
            self.send(self.telegram(STX, body), self.args.reaction_ms)
            self.new_session()
        else:
            self.seed = self.img.seed or '%08X' % random.getrandbits(32)
            self.send(self.telegram(SOH, b'P0' + bytes([STX]) + b'(' + self.seed.encode() + b')'),
                      self.args.reaction_ms)

    def frame(self, frame):
        cmd = frame[1:3].decode('ascii', 'replace')
        good = len(frame) >= 3 and bcc(frame[1:]) == 0
        if frame[0] == SOH and cmd == 'B0':
            self.new_session()
            return self.send(bytes([NAK]))
        m = re.fullmatch(rb'\x01([A-Z][0-9A-Z])\x02([0-9A-F]*)\((.*)\)\x03.', frame, re.S)
        if frame[0] == SOH and cmd[:1] == 'P' and m:
            return self.password(cmd[1], m.group(3).decode('ascii', 'replace'))
        if not good:
            self.log('bad BCC')
            return self.send(bytes([NAK]))
        if not m or cmd not in ('R1', 'W1', 'R2', 'W2', 'E2', 'R4', 'NL'):
            return self.firmware(frame)
        addr_text, operand = m.group(2).decode(), m.group(3).decode('ascii', 'replace')
        addr = int(addr_text or '0', 16)
        try:
            if cmd == 'W1' and addr in self.img.mppc and len(addr_text) >= 4:
                return self.mppc(addr, operand)
            reply = getattr(self, 'cmd_' + cmd)(addr, operand, len(addr_text) == 2)
        except (ValueError, TypeError) as e:
            self.log('refused: %s' % e)
            reply = bytes([NAK])
        self.send(reply)

    def password(self, level, pw):
        pw, want = pw.upper(), {k: v.upper() for k, v in self.img.passwords.items()}
        pa = want.get('A') or self.seed.upper()          # the PA answer to this session's seed
        granted = level if level in '1234' and want.get(level) == pw else None
        if granted is None and level in '2A' and pa and pw == pa:
            granted = 'A'
        self.log('password P%s %s' % (level, 'accepted: access ' + granted if granted else 'refused'))
        self.send(bytes([ACK if granted else NAK]))

    def firmware(self, frame):
        now = time.monotonic()
        if now < self.busy_until:
            self.log('firmware frame of %d bytes: busy writing flash' % len(frame))
            return self.send(bytes([NAK]))
        self.busy_until = now + self.args.busy_ms / 1000.0
        self.log('firmware frame of %d bytes accepted' % len(frame))
        self.send(bytes([ACK]))

    # ---- commands: each returns the reply --------------------------------------------------------
    @staticmethod
    def read(space, addr, count):
        return bytes(space.get(addr + i, 0) for i in range(count))

    def data(self, body):
        return self.telegram(STX, body)

    def cmd_R1(self, addr, operand, extended):
        if extended:                                     # R1 02(0001): read at the NL pointer
            if addr != 2 or not self.pointer:
                raise ValueError('no NL pointer')
            return self.data(b'02(' + self.read(self.img.mem, *self.pointer).hex().upper().encode() + b')')
        return self.data(b'(' + self.read(self.img.mem, addr, int(operand, 16)).hex().upper().encode() + b')')

    def cmd_W1(self, addr, operand, extended):
        if extended:                                     # W1 04(0001hex): write at the NL pointer
            data = bytes.fromhex(operand[4:])
            if addr != 4 or not self.pointer or len(data) != self.pointer[1]:
                raise ValueError('W1 does not match the NL pointer')
            addr = self.pointer[0]
        else:
            data = bytes.fromhex(operand)
        Image.store(self.img.mem, addr, data.hex())
        return bytes([ACK])

    def cmd_NL(self, addr, operand, extended):
        self.pointer = (addr, int(operand, 16))
        return bytes([ACK])

    def cmd_R2(self, addr, operand, extended):
        value = self.img.formatted.get(addr)
        if value is None:
            value = self.read(self.img.mem, addr, int(operand or '1', 16)).hex().upper()
        return self.data(('(%s)' % value).encode('ascii'))

    def cmd_W2(self, addr, operand, extended):
        self.img.formatted[addr] = operand
        return bytes([ACK])

    def cmd_E2(self, addr, operand, extended):
        if time.monotonic() < self.busy_until:
            return bytes([NAK])
        self.busy_until = time.monotonic() + self.args.busy_ms / 1000.0
        self.log('execute %04X(%s)' % (addr, operand))
        return bytes([ACK])

    def cmd_R4(self, addr, operand, extended):
        data = self.read(self.img.mem, addr, int(operand, 16) if operand.strip() else 64)
        chunks = [data[i:i + 16] for i in range(0, len(data), 16)] or [b'']
        self.blocks = [self.telegram(STX, b'(' + c.hex().upper().encode() + b')',
                                     ETX if i == len(chunks) - 1 else EOT) for i, c in enumerate(chunks)]
        return self.blocks[0]

    def mppc(self, cmd, operand):
        kind, reg = self.img.mppc[cmd]
        mem = self.img.mppcmem
        if kind == 'block-read':
            addr, data = int(operand[:4], 16), self.read(mem, int(operand[:4], 16), 16).hex().upper()
        elif kind == 'block-write':
            addr, data = int(operand[:4], 16), 'BB'
            Image.store(mem, addr, operand[4:])
        elif kind == 'write':
            addr, data = cmd, 'BB'
            Image.store(mem, reg, operand)
        elif kind == 'read':
            addr, data = cmd, self.read(mem, reg, int(operand, 16)).hex().upper()
        else:
            return self.send(bytes([NAK]))
        self.send(bytes([ACK]))
        self.send(self.telegram(SOH, b'W1' + bytes([STX]) + ('%04X(%s)' % (addr, data)).encode()), 50)


def main():
    p = argparse.ArgumentParser(description='Stand-in for the electricity meter behind the optical probe.')
    p.add_argument('--port', default='COM1', help='port name the program opens (COM<n>)')
    p.add_argument('--dir', default='.', help="the program's working directory, where the link goes")
    p.add_argument('--image', default=os.path.join(os.path.dirname(os.path.abspath(__file__)), 'meter.img'))
    for level in '1234':
        p.add_argument('--password-level' + level, help='level %s flag password (overrides the image)' % level)
    p.add_argument('--password-pa', help="PA password (default: this session's P0 seed)")
    p.add_argument('--reaction-ms', type=int, default=300, help='wait before the ident, P0 and read-out')
    p.add_argument('--busy-ms', type=int, default=300, help='flash busy time after a firmware frame or E2')
    meter = Meter(p.parse_args())
    signal.signal(signal.SIGTERM, lambda *a: sys.exit(0))
    try:
        meter.run()
    except KeyboardInterrupt:
        pass
    finally:
        if os.path.islink(meter.link):
            os.unlink(meter.link)


if __name__ == '__main__':
    main()
