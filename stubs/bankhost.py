#!/usr/bin/env python3
"""Stand-in for the bank host that a P400 terminal reaches through the P400DORMENEX library.

It listens on 127.0.0.1, plain TCP and TLS, and answers each ISO8583 request (two length bytes,
MTI, binary bitmap, fixed-width ASCII fields 3, 4, 11 and 41, as terminal.py builds them) with the
reply MTI and the same fields plus 38, an approval code derived from the request, and 39, the
response code: 00, or 51 when the amount is over --limit. The reply's length and the message go out
in two pieces. The TLS side uses the key kept here (bankhost.key) and the certificate that the
library embeds (003_P400DORMENEX/src/sslcert.pem).

  python3 stubs/bankhost.py --port 4202 --tls-port 4203 [--limit 500]
"""
import argparse
import os
import socketserver
import ssl
import threading
import time

HERE = os.path.dirname(os.path.abspath(__file__))
WIDTHS = {3: 6, 4: 12, 11: 6, 38: 6, 39: 2, 41: 8}


def answer(request, limit):
    mti, bitmap, body = request[:4], int.from_bytes(request[4:12], "big"), request[12:].decode("ascii")
    values, at = {}, 0
    for bit in sorted(b for b in WIDTHS if bitmap & (1 << (64 - b))):
        values[bit], at = body[at:at + WIDTHS[bit]], at + WIDTHS[bit]
    amount, stan = int(values.get(4, "0")), int(values.get(11, "0"))
    values[38] = "%06d" % ((stan * 104729 + amount * 31 + int(mti)) % 1000000)
    values[39] = "51" if limit is not None and amount > limit * 100 else "00"
    bitmap = sum(1 << (64 - bit) for bit in values)
    reply = ("%04d" % (int(mti) + 10)).encode() + bitmap.to_bytes(8, "big")
    reply += "".join(values[b] for b in sorted(values)).encode()
    return len(reply).to_bytes(2, "big") + reply


def handler(limit):
    class Handler(socketserver.BaseRequestHandler):
        def handle(self):
            head = self.request.recv(2)
            size = int.from_bytes(head, "big")
            request = b""
            while len(request) < size:
                chunk = self.request.recv(size - len(request))
                if not chunk:
                    return
                request += chunk
            reply = answer(request, limit)
            # The length and the message go out as two pieces, as a host's TCP segments may.
            self.request.sendall(reply[:2])
            time.sleep(0.05)
            self.request.sendall(reply[2:])
    return Handler


class TlsServer(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True
    context = None

    def get_request(self):
        sock, address = super().get_request()
        return self.context.wrap_socket(sock, server_side=True), address


def main():
    parser = argparse.ArgumentParser(description="Bank-host stand-in for ISO8583 over TCP and TLS.")
    parser.add_argument("--port", type=int, default=4202)
    parser.add_argument("--tls-port", type=int, default=4203)
    parser.add_argument("--limit", type=float, help="amounts over this are declined (51)")
    parser.add_argument("--cert", default=os.path.join(HERE, "..", "003_P400DORMENEX", "src", "sslcert.pem"))
    parser.add_argument("--key", default=os.path.join(HERE, "bankhost.key"))
    args = parser.parse_args()

    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    plain = socketserver.ThreadingTCPServer(("127.0.0.1", args.port), handler(args.limit))
    secure = TlsServer(("127.0.0.1", args.tls_port), handler(args.limit))
    secure.context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    secure.context.load_cert_chain(args.cert, args.key)
    threading.Thread(target=secure.serve_forever, daemon=True).start()
    print("bank host ready on", args.port, "and", args.tls_port, flush=True)
    plain.serve_forever()


if __name__ == "__main__":
    main()
