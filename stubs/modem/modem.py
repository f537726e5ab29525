#!/usr/bin/env python3
"""GSM modem stand-in for the SMS gateway of type modem (admin Handler_Modem): answers the Hayes AT
exchange the handler makes (AT, ATE0, AT+CMEE, ATI, AT+CPIN?/=, AT+CSQ, AT+CREG?, AT+CMGF,
AT+CMGS in text or PDU mode) over TCP: type MODEMIP connects to it directly, type MODEM through
the SerialNET stand-in with SERIALNET_DEVICE=tcp:127.0.0.1:<port>. Every command line it
receives, and every message given with AT+CMGS, is appended as one JSON line to the output file.

  python3 modem.py [--port 2323] [--pin 1234] [--signal 20] [--out modem.jsonl]

With --pin the SIM asks for that PIN (+CPIN: SIM PIN) until AT+CPIN=<pin> gives it; a wrong PIN
gets +CME ERROR: 16. --signal 0 makes AT+CSQ report no signal.
"""
import argparse, json, socketserver, threading

lock = threading.Lock()


class Modem:
    def __init__(self, cfg, write):
        self.cfg, self.write, self.buf = cfg, write, b""
        self.pin_ok = cfg.pin is None
        self.echo, self.mode, self.cmgs = True, 0, None

    def record(self, rec):
        with lock, open(self.cfg.out, "a", encoding="utf-8") as f:
            f.write(json.dumps(rec, ensure_ascii=False) + "\n")

    def feed(self, data):
        self.buf += data
        while True:
            if self.cmgs is not None:
                if b"\x1a" not in self.buf:
                    return
                body, self.buf = self.buf.split(b"\x1a", 1)
                self.record({"sms": self.cmgs, "mode": "text" if self.mode else "pdu",
                             "data": body.decode("latin-1").strip()})
                self.cmgs = None
                self.write(b"\r\n+CMGS: 1\r\n\r\nOK\r\n")
                continue
            if b"\r" not in self.buf:
                return
            line, self.buf = self.buf.split(b"\r", 1)
            cmd = line.decode("latin-1").strip().lstrip("\x1a").strip()
            if cmd:
                self.command(cmd)

    def command(self, cmd):
        self.record({"command": "AT+CPIN=****" if cmd.upper().startswith("AT+CPIN=") else cmd})
        echo = (cmd + "\r").encode("latin-1") if self.echo else b""
        up = cmd.upper()
        if not up.startswith("AT"):
            return self.write(echo + b"\r\nERROR\r\n")
        if up.startswith("AT+CMGS="):
            self.cmgs = cmd[8:].strip('"')
            return self.write(echo + b"\r\n> ")
        if up == "ATE0":
            self.echo = False
            reply = "OK"
        elif up in ("AT", "ATE1") or up.startswith("AT+CMEE"):
            reply = "OK"
        elif up == "ATI":
            reply = "Modem stand-in\r\n\r\nOK"
        elif up == "AT+CPIN?":
            reply = "+CPIN: " + ("READY" if self.pin_ok else "SIM PIN") + "\r\n\r\nOK"
        elif up.startswith("AT+CPIN="):
            self.pin_ok = self.pin_ok or cmd[8:].strip('"') == self.cfg.pin
            reply = "OK" if self.pin_ok else "+CME ERROR: 16"
        elif not self.pin_ok:
            reply = "+CME ERROR: 11"
        elif up == "AT+CSQ":
            reply = "+CSQ: %d,99\r\n\r\nOK" % self.cfg.signal
        elif up == "AT+CREG?":
            reply = "+CREG: 0,%d\r\n\r\nOK" % (1 if self.cfg.signal else 0)
        elif up in ("AT+CMGF=0", "AT+CMGF=1"):
            self.mode = int(up[-1])
            reply = "OK"
        else:
            reply = "ERROR"
        self.write(echo + ("\r\n" + reply + "\r\n").encode("latin-1"))


class Session(socketserver.BaseRequestHandler):
    def handle(self):
        m = Modem(self.server.cfg, self.request.sendall)
        while True:
            data = self.request.recv(1024)
            if not data:
                return
            m.feed(data)


if __name__ == "__main__":
    ap = argparse.ArgumentParser(description="GSM modem stand-in (AT commands)")
    ap.add_argument("--port", type=int, default=2323)
    ap.add_argument("--pin")
    ap.add_argument("--signal", type=int, default=20)
    ap.add_argument("--out", default="modem.jsonl")
    cfg = ap.parse_args()
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    srv = socketserver.ThreadingTCPServer(("127.0.0.1", cfg.port), Session)
    srv.daemon_threads = True
    srv.cfg = cfg
    print("Modem stand-in listening on 127.0.0.1:%d, writing %s" % (srv.server_address[1], cfg.out), flush=True)
    srv.serve_forever()
