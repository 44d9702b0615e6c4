#!/usr/bin/env python3
"""Stand-in for a handset on a serial line.

Usage: phone.py FOLDER N
Makes a pseudo-terminal, links it as FOLDER/COMN and answers what comes in, until killed:
- a QC diagnostic frame (bytes up to 7E, with 7D escapes) whose CRC-16 checks (low byte first)
  is answered with the same opcode and data, framed the same way; a frame whose CRC fails is
  answered with 13 followed by what came;
- an AT line (ending CR) is answered like a modem with echo on: the line, then OK;
- other raw bytes are echoed once nothing more has come for a moment.
"""
import os, select, sys, tty


def crc16(data):
    crc = 0xFFFF
    for b in data:
        crc ^= b
        for _ in range(8):
            crc = (crc >> 1) ^ 0x8408 if crc & 1 else crc >> 1
    return crc ^ 0xFFFF


def unescape(data):
    out, i = bytearray(), 0
    while i < len(data):
        if data[i] == 0x7D and i + 1 < len(data):
            out.append(data[i + 1] ^ 0x20)
            i += 2
        else:
            out.append(data[i])
            i += 1
    return bytes(out)


def frame(body):
    crc = crc16(body)
    out = bytearray()
    for b in body + bytes([crc & 0xFF, crc >> 8]):
        out += bytes([0x7D, b ^ 0x20]) if b in (0x7D, 0x7E) else bytes([b])
    return bytes(out + b"\x7e")


def answer(pending):
    """Returns (reply, rest) for the first complete message in pending, or (None, pending)."""
    if pending[:2].upper() == b"AT":
        end = pending.find(b"\r")
        if end < 0:
            return None, pending
        return pending[:end + 1] + b"\r\nOK\r\n", pending[end + 1:]
    end = pending.find(b"\x7e")
    if end < 0:
        return None, pending
    raw, body = pending[:end + 1], unescape(pending[:end])
    if len(body) > 2 and crc16(body[:-2]) == body[-2] | body[-1] << 8:
        return frame(body[:-2]), pending[end + 1:]
    return b"\x13" + raw, pending[end + 1:]


def main():
    folder, number = sys.argv[1], sys.argv[2]
    master, slave = os.openpty()
    tty.setraw(slave)
    link = os.path.join(folder, "COM" + number)
    if os.path.lexists(link):
        os.remove(link)
    os.symlink(os.ttyname(slave), link)
    pending = b""
    while True:
        ready, _, _ = select.select([master], [], [], 0.3)
        if ready:
            pending += os.read(master, 4096)
            while pending:
                reply, pending = answer(pending)
                if reply is None:
                    break
                os.write(master, reply)
        elif pending:
            os.write(master, pending)
            pending = b""


if __name__ == "__main__":
    main()
