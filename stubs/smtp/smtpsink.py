#!/usr/bin/env python3
"""SMTP stand-in: a local mail sink for the suite's outgoing mail (pickup mails, alerts).
Accepts every message on 127.0.0.1 and stores it, as received, in a folder as <n>.eml
(first lines: X-Mail-From / X-Rcpt-To). Delivers nothing.
Usage: smtpsink.py [--port 25] [--dir /tmp/security-mail]"""
import argparse, os, socketserver

class Session(socketserver.StreamRequestHandler):
    def reply(self, line):
        self.wfile.write((line + "\r\n").encode())

    def handle(self):
        self.reply("220 127.0.0.1 SMTP sink")
        sender, rcpts = "", []
        while True:
            line = self.rfile.readline()
            if not line:
                return
            cmd = line.decode("latin-1").rstrip("\r\n")
            verb = cmd[:4].upper()
            if verb in ("HELO", "EHLO"):
                self.reply("250 127.0.0.1")
            elif verb == "MAIL":
                sender, rcpts = cmd.split(":", 1)[1].strip(), []
                self.reply("250 OK")
            elif verb == "RCPT":
                rcpts.append(cmd.split(":", 1)[1].strip())
                self.reply("250 OK")
            elif verb == "DATA":
                self.reply("354 End data with <CR><LF>.<CR><LF>")
                data = []
                while True:
                    l = self.rfile.readline()
                    if not l or l.rstrip(b"\r\n") == b".":
                        break
                    data.append(l[1:] if l.startswith(b"..") else l)
                n = len(os.listdir(self.server.dir)) + 1
                with open(os.path.join(self.server.dir, "%d.eml" % n), "wb") as f:
                    f.write(("X-Mail-From: %s\r\nX-Rcpt-To: %s\r\n" % (sender, ", ".join(rcpts))).encode())
                    f.write(b"".join(data))
                self.reply("250 OK stored")
            elif verb == "QUIT":
                self.reply("221 Bye")
                return
            else:
                self.reply("250 OK")

if __name__ == "__main__":
    a = argparse.ArgumentParser()
    a.add_argument("--port", type=int, default=25)
    a.add_argument("--dir", default="/tmp/security-mail")
    o = a.parse_args()
    os.makedirs(o.dir, exist_ok=True)
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    srv = socketserver.ThreadingTCPServer(("127.0.0.1", o.port), Session)
    srv.dir = o.dir
    srv.serve_forever()
