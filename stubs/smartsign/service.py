#!/usr/bin/env python3
"""Stand-in for the SmartSign signing service that SmartSignClientDLL.dll talks to.

Usage: python3 signservice.py <port>   (port 0 picks a free one; the port is printed)
Listens on 127.0.0.1. One request a connection:
  "PING\\n"                                  -> "OK\\n"
  "SIGN <channel bytes> <document bytes>\\n" channel document
                                            -> "OK <bytes>\\n" signed document, or "ERR <text>\\n"
Signing appends to the PDF an incremental update holding a signature object
(/Type /Sig) whose /Contents is HMAC-SHA256 over the received document (the bytes /ByteRange
names), keyed with the channel, and whose /Name is the channel.
"""
import hashlib
import hmac
import re
import socketserver
import sys
import time


def pdf_string(text):
    return b"(" + re.sub(rb"([()\\])", rb"\\\1", text) + b")"


def sign(doc, channel):
    at = doc.rfind(b"startxref")
    m = re.match(rb"startxref\s+(\d+)", doc[at:]) if at >= 0 else None
    if not doc.startswith(b"%PDF-") or not m:
        raise ValueError("not a PDF")
    prev = int(m.group(1))
    trailer = doc[prev:at]
    size = re.search(rb"/Size\s+(\d+)", trailer)
    root = re.search(rb"/Root\s+\d+\s+\d+\s+R", trailer)
    if not size or not root:
        raise ValueError("no trailer")
    info = re.search(rb"/Info\s+\d+\s+\d+\s+R", trailer)
    num = int(size.group(1))
    mac = hmac.new(channel, doc, hashlib.sha256).hexdigest().encode()
    out = doc if doc.endswith(b"\n") else doc + b"\n"
    obj_at = len(out)
    out += b"%d 0 obj\n<< /Type /Sig /Filter /StandIn.HMAC /SubFilter /hmac.sha256 /Name %s" % (
        num, pdf_string(channel))
    out += b" /M (D:%s) /ByteRange [0 %d] /Contents <%s> >>\nendobj\n" % (
        time.strftime("%Y%m%d%H%M%S").encode(), len(doc), mac)
    xref_at = len(out)
    out += b"xref\n0 1\n0000000000 65535 f \n%d 1\n%010d 00000 n \n" % (num, obj_at)
    out += b"trailer\n<< /Size %d %s%s /Prev %d >>\nstartxref\n%d\n%%%%EOF\n" % (
        num + 1, root.group(0), b" " + info.group(0) if info else b"", prev, xref_at)
    return out


class Handler(socketserver.StreamRequestHandler):
    def handle(self):
        words = self.rfile.readline(200).split()
        if words == [b"PING"]:
            self.wfile.write(b"OK\n")
        elif len(words) == 3 and words[0] == b"SIGN":
            channel = self.rfile.read(int(words[1]))
            doc = self.rfile.read(int(words[2]))
            try:
                signed = sign(doc, channel)
            except ValueError as e:
                self.wfile.write(b"ERR %s\n" % str(e).encode())
                print("refused:", e, flush=True)
                return
            self.wfile.write(b"OK %d\n" % len(signed) + signed)
            print("signed %d bytes for channel %s" % (len(doc), channel.decode(errors="replace")),
                  flush=True)
        else:
            self.wfile.write(b"ERR bad request\n")


if __name__ == "__main__":
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    server = socketserver.ThreadingTCPServer(("127.0.0.1", int(sys.argv[1])), Handler)
    print("listening on 127.0.0.1:%d" % server.server_address[1], flush=True)
    server.serve_forever()
