#!/usr/bin/env python3
"""Stand-in for a card-payment terminal: the device is not to be had here.

It opens a pseudo-terminal, links the slave side at the path given on the command line and speaks
the frame protocol that the ECRLib libraries implement: SOH, two length bytes (payload + 1,
big-endian), the sequence byte, the payload (class byte, function byte, TLV fields) and a trailing
byte; ACK and NACK are single bytes. Every reply is computed from its command and from what the
stand-in has done since it started: trace numbers count up, a Void needs a trace that it issued,
BatchTotal and Settlement report what was done since the last settlement, and the balance follows
the transactions. Commands that come while it works on one are acknowledged at once and answered
in turn. With --p400 a host-bound command is first relayed, as a COMM_ISO8583 frame,
through the library to the bank-host stand-in (bankhost.py), whose answer goes into the reply.

  python3 stubs/terminal.py /tmp/ttyECR [--limit 500] [--p400 --host-port 4202 --ddtd TCP]
"""
import argparse
import datetime
import os
import pty
import select
import signal
import sys
import time
import tty

SOH, ACK, NACK = 0x01, 0x06, 0x15

TRANS_AMOUNT, TRACE, TIME, DATE = 0xDF04, 0xDF0B, 0xDF0C, 0xDF0D
RRN, AUTH_CODE, RESP_CODE, HOST_RESP_CODE = 0xDF25, 0xDF26, 0xDF27, 0xDF28
TERMINAL_ID, PASSWORD, BATCH_TOTAL = 0xDF29, 0xDF88, 0xDF85
CARDHOLDER_NAME, DDTD, ISO_HOST_IP, ISO_PORT, ISO_MSG_LEN, ISO_MSG = 0xDF82, 0xDF95, 0xDF96, 0xDF97, 0xDF98, 0xDF99

SALE, CASH, REFUND, CASHBACK, VOID, BALANCE, LOGON, PREAUTH, COMPLETION, PAYMENT = 1, 3, 4, 5, 6, 7, 9, 0x0A, 0x0B, 0x0C
DEPOSIT, IDCARD, UMONEY, SETTLE, UMONEY_SETTLE, LAST_TRANSACTION, BATCH, ISO8583 = 0x0D, 0x0E, 0x0F, 0x10, 0x11, 0x16, 0x21, 0x99
DEBITS = {SALE, CASH, CASHBACK, COMPLETION, PAYMENT, UMONEY}
CREDITS = {REFUND, DEPOSIT}
# Commands that a P400 terminal settles with the bank host before it answers.
HOST_BOUND = DEBITS | CREDITS | {VOID, PREAUTH, BALANCE, LOGON, SETTLE, UMONEY_SETTLE, 0x12, 0x13, 0x14}
TERMINAL = "TERM0001"


def bcd(digits):
    if len(digits) % 2:
        digits += "F"
    return bytes.fromhex(digits)


def unbcd(data):
    return data.hex().upper().replace("F", "")


def tlv(tag, value):
    n = len(value)
    length = bytes([n]) if n < 128 else bytes([0x81, n]) if n < 256 else bytes([0x82, n >> 8, n & 0xFF])
    return tag.to_bytes(2, "big") + length + value


def parse_tlvs(data):
    fields, i = {}, 0
    while i + 3 <= len(data):
        tag, n, i = int.from_bytes(data[i:i + 2], "big"), data[i + 2], i + 3
        if n > 0x80:
            n, i = int.from_bytes(data[i:i + n - 0x80], "big"), i + n - 0x80
        fields[tag] = data[i:i + n]
        i += n
    return fields


class Line:
    """The master side of the pseudo-terminal, read byte by byte."""

    def __init__(self, fd):
        self.fd, self.buf = fd, bytearray()

    def read(self, n, timeout):
        end = time.time() + timeout
        while len(self.buf) < n:
            left = end - time.time()
            if left <= 0 or not select.select([self.fd], [], [], left)[0]:
                return None
            try:
                self.buf += os.read(self.fd, 4096)
            except OSError:  # no one holds the slave side open at the moment
                time.sleep(0.05)
        data, self.buf[:] = bytes(self.buf[:n]), self.buf[n:]
        return data

    def frame(self, timeout):
        """Next frame as (seq, payload), passing over the library's ACK and NACK bytes."""
        while True:
            head = self.read(1, timeout)
            if head is None:
                return None
            if head[0] != SOH:
                continue
            size = self.read(2, 5)
            body = size and self.read(int.from_bytes(size, "big") + 1, 5)
            if body:
                return body[0], body[1:-1]

    def send(self, seq, payload):
        size = len(payload) + 1
        # The library's ACK is passed over by the next frame(): it may come after the library's
        # next command, since the library writes it from its reader thread.
        os.write(self.fd, bytes([SOH, size >> 8, size & 0xFF, seq]) + payload + b"\xff")

    def ack(self, byte=ACK):
        os.write(self.fd, bytes([byte]))


class Terminal:
    def __init__(self, args, line):
        self.args, self.line = args, line
        self.trace = 0
        self.balance = int(round(args.balance * 100))
        self.issued = {}  # trace -> [function, amount, voided]
        self.batch = []  # traces since the last settlement
        self.last = {}

    def host(self, seq, function, amount, trace):
        """Relays an ISO8583 request through the library; gives the host's (auth code, resp code)."""
        mti = {PREAUTH: "0100", SETTLE: "0500", UMONEY_SETTLE: "0500"}.get(function, "0800" if amount is None else "0200")
        values = {3: "%02d0000" % (function % 100), 4: "%012d" % (amount or 0), 11: "%06d" % trace, 41: TERMINAL}
        bitmap = sum(1 << (64 - bit) for bit in values)
        iso = mti.encode() + bitmap.to_bytes(8, "big") + "".join(values[b] for b in sorted(values)).encode()
        iso = len(iso).to_bytes(2, "big") + iso
        fields = [tlv(ISO_HOST_IP, self.args.host_ip.encode()), tlv(ISO_PORT, str(self.args.host_port).encode()),
                  tlv(DDTD, self.args.ddtd.encode()), tlv(ISO_MSG_LEN, str(len(iso)).encode()), tlv(ISO_MSG, iso)]
        self.line.send(seq, bytes([1, ISO8583]) + b"".join(fields))
        answer = self.line.frame(self.args.host_timeout)
        if answer is None:
            return None, "91"
        self.line.ack()
        time.sleep(self.args.pause)
        reply = parse_tlvs(answer[1][2:]).get(ISO_MSG, b"")[2:]
        # 0210 reply with fields 3, 4, 11, 38, 39 and 41 in their fixed widths
        body = reply[12:].decode("ascii", "replace")
        if len(body) < 40:
            return None, "96"
        return body[24:30], body[30:32]

    def answer(self, seq, function, fields):
        now = datetime.datetime.now()
        amount = int(unbcd(fields[TRANS_AMOUNT])) if TRANS_AMOUNT in fields else None
        reply = {tag: value for tag, value in fields.items() if tag not in (PASSWORD, TRACE)}
        reply[DATE], reply[TIME] = bcd(now.strftime("%d%m%Y")), bcd(now.strftime("%H%M%S"))
        reply[TERMINAL_ID] = TERMINAL.encode()
        code = "00"
        original = None
        if function == VOID:
            original = self.issued.get(int(unbcd(fields.get(TRACE, b"")) or 0))
            if original is None or original[2] or original[0] not in DEBITS | CREDITS:
                code = "12"
            else:
                amount = original[1]
        elif amount is not None and self.args.limit is not None and amount > self.args.limit * 100:
            code = "51"
        if function in DEBITS | CREDITS | {VOID, PREAUTH}:
            self.trace += 1
            reply[TRACE] = bcd("%06d" % self.trace)
            auth = None
            if code == "00" and self.args.p400 and function in HOST_BOUND:
                auth, code = self.host(seq, function, amount, self.trace)
            if code == "00":
                reply[AUTH_CODE] = (auth or "%06d" % ((self.trace * 7919 + amount) % 1000000)).encode()
                reply[RRN] = ("%s%06d" % (now.strftime("%y%m%d"), self.trace)).encode()
                self.issued[self.trace] = [function, amount, False]
                sign = -1 if function in DEBITS else 1 if function in CREDITS else 0
                if original is not None:
                    original[2] = True
                    sign = 1 if original[0] in DEBITS else -1
                self.balance += sign * amount
                if function != PREAUTH:
                    self.batch.append(self.trace)
            if amount is not None:
                reply[TRANS_AMOUNT] = bcd("%012d" % amount)
            self.last = reply
        elif function == LAST_TRANSACTION:
            reply = {**self.last, **reply}
        else:
            if self.args.p400 and function in HOST_BOUND:
                code = self.host(seq, function, None, self.trace)[1]
            if function == BALANCE:
                reply[TRANS_AMOUNT] = bcd("%012d" % self.balance)
            elif function in (BATCH, SETTLE, UMONEY_SETTLE):
                live = [self.issued[t] for t in self.batch if not self.issued[t][2] and self.issued[t][0] != VOID]
                reply[BATCH_TOTAL] = bcd("%04d" % len(live))
                reply[TRANS_AMOUNT] = bcd("%012d" % sum(t[1] for t in live))
                if function != BATCH and code == "00":
                    self.batch = []
            elif function == IDCARD:
                reply[CARDHOLDER_NAME] = b"CARD HOLDER"
        reply[RESP_CODE] = code.encode()
        reply[HOST_RESP_CODE] = bcd(code)
        return bytes([1, function]) + b"".join(tlv(tag, value) for tag, value in reply.items())

    def receive(self, timeout):
        """Next command, acknowledged as the mode says."""
        got = self.line.frame(timeout)
        if got is not None and self.args.mode != "silent":
            self.line.ack(NACK if self.args.mode == "nack" else ACK)
        return got

    def serve(self):
        waiting = []  # commands acknowledged while the terminal was busy, answered in turn
        while True:
            got = waiting.pop(0) if waiting else self.receive(3600)
            if got is None or self.args.mode != "answer":
                continue
            seq, payload = got
            end = time.time() + self.args.pause
            while time.time() < end:
                more = self.receive(end - time.time())
                if more is not None:
                    waiting.append(more)
            reply = self.answer(seq, payload[1], parse_tlvs(payload[2:]))
            if self.args.noise:
                self.line.ack(0x3F)  # a stray byte on the line before the reply
                time.sleep(0.1)
            self.line.send(seq, reply)


def main():
    parser = argparse.ArgumentParser(description="Payment-terminal stand-in on a pseudo-terminal.")
    parser.add_argument("link", help="path at which the serial port appears")
    parser.add_argument("--limit", type=float, help="amounts over this are declined (51)")
    parser.add_argument("--balance", type=float, default=1000.0, help="card balance at start")
    parser.add_argument("--mode", choices=["answer", "nack", "silent", "mute"], default="answer",
                        help="answer, refuse (nack), ignore (silent) or only acknowledge (mute) commands")
    parser.add_argument("--noise", action="store_true", help="send a stray byte before each reply")
    parser.add_argument("--pause", type=float, default=0.2, help="seconds between an ACK and the reply")
    parser.add_argument("--p400", action="store_true", help="relay host-bound commands to the bank host")
    parser.add_argument("--host-ip", default="127.0.0.1")
    parser.add_argument("--host-port", type=int, default=4202)
    parser.add_argument("--ddtd", choices=["TCP", "SSL"], default="TCP")
    parser.add_argument("--host-timeout", type=float, default=10.0)
    args = parser.parse_args()

    master, slave = pty.openpty()
    tty.setraw(slave)
    if os.path.lexists(args.link):
        os.unlink(args.link)
    os.symlink(os.ttyname(slave), args.link)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    print("terminal ready at", args.link, flush=True)
    try:
        Terminal(args, Line(master)).serve()
    finally:
        os.unlink(args.link)


if __name__ == "__main__":
    main()
