#!/usr/bin/env python3
"""SMSC stand-in: a small SMPP 3.4 server on 127.0.0.1 for the SMS gateway of type smpp
(admin smpp.vb through the FENDANIX.SMS SMPP library). It answers bind_transceiver/transmitter/receiver,
submit_sm, enquire_link and unbind with real PDUs (generic_nack for anything else) and appends
every message it accepts, concatenated parts joined, as one JSON line to the output file.

  python3 smsc.py [--port 2775] [--system-id ID --password PW] [--out messages.jsonl]

A bind is refused (ESME_RINVSYSID / ESME_RINVPASWD) when --system-id/--password are given and
differ; a destination that is not a phone number gets ESME_RINVDSTADR.
"""
import argparse, json, socketserver, struct, threading

GSM = ("@£$¥èéùìòÇ\nØø\rÅåΔ_ΦΓΛΩΠΨΣΘΞ\x1bÆæßÉ !\"#¤%&'()*+,-./0123456789:;<=>?"
       "¡ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÑÜ§¿abcdefghijklmnopqrstuvwxyzäöñüà")
GSM_EXT = {0x0A: "\f", 0x14: "^", 0x28: "{", 0x29: "}", 0x2F: "\\", 0x3C: "[", 0x3D: "~",
           0x3E: "]", 0x40: "|", 0x65: "€"}
BINDS = {0x1: 0x80000001, 0x2: 0x80000002, 0x9: 0x80000009}
SUBMIT_SM, UNBIND, ENQUIRE_LINK, GENERIC_NACK = 0x4, 0x6, 0x15, 0x80000000
ROK, RINVCMDLEN, RINVCMDID, RINVBNDSTS, RALYBND = 0x0, 0x2, 0x3, 0x4, 0x5
RINVDSTADR, RINVPASWD, RINVSYSID = 0xB, 0xE, 0xF

lock = threading.Lock()
state = {"next_id": 1, "parts": {}}


def decode(data, coding):
    if coding in (0x00, 0x10, 0xF0, 0xF1, 0xF2, 0xF3):
        out, esc = [], False
        for b in data:
            if esc:
                out.append(GSM_EXT.get(b, "?")); esc = False
            elif b == 0x1B:
                esc = True
            else:
                out.append(GSM[b] if b < 128 else "?")
        return "".join(out)
    if coding in (0x08, 0x18):
        return data.decode("utf-16-be", "replace")
    if coding == 0x01:
        return data.decode("ascii", "replace")
    return data.decode("latin-1")


class Reader:
    def __init__(self, body):
        self.b, self.o = body, 0

    def byte(self):
        self.o += 1
        return self.b[self.o - 1]

    def cstr(self):
        end = self.b.index(0, self.o)
        s = self.b[self.o:end].decode("ascii", "replace")
        self.o = end + 1
        return s

    def raw(self, n):
        self.o += n
        return self.b[self.o - n:self.o]


class Session(socketserver.BaseRequestHandler):
    def send(self, command, status, seq, body=b""):
        self.request.sendall(struct.pack(">IIII", 16 + len(body), command, status, seq) + body)

    def recv(self, n):
        buf = b""
        while len(buf) < n:
            chunk = self.request.recv(n - len(buf))
            if not chunk:
                raise EOFError
            buf += chunk
        return buf

    def handle(self):
        self.bound = None
        try:
            while True:
                length, command, status, seq = struct.unpack(">IIII", self.recv(16))
                if length < 16 or length > 65536:
                    self.send(GENERIC_NACK, RINVCMDLEN, seq)
                    return
                body = self.recv(length - 16)
                if command in BINDS:
                    self.bind(command, seq, Reader(body))
                elif command == SUBMIT_SM:
                    try:
                        self.submit(seq, Reader(body))
                    except (ValueError, IndexError):  # body shorter than its fields
                        self.send(GENERIC_NACK, RINVCMDLEN, seq)
                elif command == ENQUIRE_LINK:
                    self.send(0x80000015, ROK, seq)
                elif command == UNBIND:
                    self.send(0x80000006, ROK if self.bound else RINVBNDSTS, seq)
                    if self.bound:
                        return
                else:
                    self.send(GENERIC_NACK, RINVCMDID, seq)
        except (EOFError, ConnectionError):
            return

    def bind(self, command, seq, r):
        system_id, password = r.cstr(), r.cstr()
        cfg = self.server.cfg
        if self.bound:
            st = RALYBND
        elif cfg.system_id is not None and system_id != cfg.system_id:
            st = RINVSYSID
        elif cfg.password is not None and password != cfg.password:
            st = RINVPASWD
        else:
            st, self.bound = ROK, system_id
        self.send(BINDS[command], st, seq, b"smsc\0" if st == ROK else b"")

    def submit(self, seq, r):
        if not self.bound:
            return self.send(0x80000004, RINVBNDSTS, seq)
        r.cstr()
        src_ton, src_npi, src = r.byte(), r.byte(), r.cstr()
        dst_ton, dst_npi, dst = r.byte(), r.byte(), r.cstr()
        esm, pid, _prio = r.byte(), r.byte(), r.byte()
        r.cstr(); validity = r.cstr()
        _reg, _repl, coding, _dflt = r.byte(), r.byte(), r.byte(), r.byte()
        sm = r.raw(r.byte())
        while r.o + 4 <= len(r.b):
            tag, ln = struct.unpack(">HH", r.raw(4))
            value = r.raw(ln)
            if tag == 0x0424:
                sm = value
        if not dst.lstrip("+").isdigit():
            return self.send(0x80000004, RINVDSTADR, seq)
        udh = None
        if esm & 0x40 and sm:
            head, sm = sm[1:1 + sm[0]], sm[1 + sm[0]:]
            i = 0
            while i + 2 <= len(head):
                if head[i] == 0x00 and head[i + 1] == 3:
                    udh = tuple(head[i + 2:i + 5])
                i += 2 + head[i + 1]
        with lock:
            msg_id = "%08X" % state["next_id"]
            state["next_id"] += 1
            text = decode(sm, coding)
            parts = 1
            if udh:
                ref, total, num = udh
                key = (self.bound, src, dst, ref)
                got = state["parts"].setdefault(key, {})
                got[num] = text
                if len(got) < total:
                    text = None
                else:
                    text, parts = "".join(got[k] for k in sorted(got)), total
                    del state["parts"][key]
            if text is not None:
                rec = {"system_id": self.bound, "from": src, "from_ton": src_ton, "from_npi": src_npi,
                       "to": dst, "to_ton": dst_ton, "to_npi": dst_npi, "data_coding": coding,
                       "protocol_id": pid, "validity": validity, "parts": parts, "text": text,
                       "message_id": msg_id}
                with open(self.server.cfg.out, "a", encoding="utf-8") as f:
                    f.write(json.dumps(rec, ensure_ascii=False) + "\n")
        self.send(0x80000004, ROK, seq, msg_id.encode("ascii") + b"\0")


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


if __name__ == "__main__":
    ap = argparse.ArgumentParser(description="SMSC stand-in (SMPP 3.4 server)")
    ap.add_argument("--port", type=int, default=2775)
    ap.add_argument("--system-id")
    ap.add_argument("--password")
    ap.add_argument("--out", default="smsc_messages.jsonl")
    cfg = ap.parse_args()
    srv = Server(("127.0.0.1", cfg.port), Session)
    srv.cfg = cfg
    print("SMSC stand-in listening on 127.0.0.1:%d, writing %s" % (srv.server_address[1], cfg.out), flush=True)
    srv.serve_forever()
