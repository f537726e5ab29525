#!/usr/bin/env python3
"""HTTP gateway stand-in: a plain local web server for the web (HTTP) SMS and voice gateway
templates (admin Handler_Web, install/data/WEBSMSTEMPLATE) and the phone-push web service
(admin Handler_Push, Google Cloud Messaging style, install/data/PUSH). It appends every request
it receives (method, path, query, content type, body) as one JSON line to the output file.

SMS/voice (any form or query request): answers "ERR: authentication failed" when --user or
--password is given and the request's user/password fields differ, "ERR: invalid number" when a
"to" field is not a phone number, else "OK <id>".
Push (a JSON body): answers 401 when --key is given and the Authorization header is not
"key=<key>"; otherwise a GCM reply: {"error":"MissingRegistration"} when the body names no
"to"/"registration_ids", else success 1.

  python3 httpgw.py [--port 8025] [--user U --password P] [--key K] [--out requests.jsonl]
"""
import argparse, json, threading, urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

lock = threading.Lock()
state = {"next_id": 1}


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        self.answer(b"")

    def do_POST(self):
        self.answer(self.rfile.read(int(self.headers.get("Content-Length") or 0)))

    def answer(self, body):
        cfg = self.server.cfg
        url = urllib.parse.urlsplit(self.path)
        ctype = self.headers.get("Content-Type") or ""
        text = body.decode("utf-8", "replace")
        with lock:
            rid = state["next_id"]
            state["next_id"] += 1
            with open(cfg.out, "a", encoding="utf-8") as f:
                f.write(json.dumps({"id": rid, "method": self.command, "path": url.path, "query": url.query,
                                    "content_type": ctype, "body": text}, ensure_ascii=False) + "\n")
        if "json" in ctype:
            if cfg.key is not None and self.headers.get("Authorization") != "key=" + cfg.key:
                return self.reply(401, "Unauthorized", "text/plain")
            msg = json.loads(text or "{}")
            if msg.get("to") or msg.get("registration_ids"):
                res = {"multicast_id": rid, "success": 1, "failure": 0, "canonical_ids": 0,
                       "results": [{"message_id": "0:%d" % rid}]}
            else:
                res = {"multicast_id": rid, "success": 0, "failure": 1, "canonical_ids": 0,
                       "results": [{"error": "MissingRegistration"}]}
            return self.reply(200, json.dumps(res, separators=(",", ":")), "application/json")
        fields = dict(urllib.parse.parse_qsl(url.query))
        if "x-www-form-urlencoded" in ctype:
            fields.update(urllib.parse.parse_qsl(text))
        if (cfg.user is not None and fields.get("user") != cfg.user) or \
                (cfg.password is not None and fields.get("password") != cfg.password):
            return self.reply(200, "ERR: authentication failed", "text/plain")
        if "to" in fields and not fields["to"].lstrip("+").isdigit():
            return self.reply(200, "ERR: invalid number", "text/plain")
        self.reply(200, "OK %d" % rid, "text/plain")

    def reply(self, code, text, ctype):
        data = text.encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def log_message(self, *args):
        pass


if __name__ == "__main__":
    ap = argparse.ArgumentParser(description="HTTP SMS/voice/push gateway stand-in")
    ap.add_argument("--port", type=int, default=8025)
    ap.add_argument("--user")
    ap.add_argument("--password")
    ap.add_argument("--key")
    ap.add_argument("--out", default="httpgw_requests.jsonl")
    cfg = ap.parse_args()
    srv = ThreadingHTTPServer(("127.0.0.1", cfg.port), Handler)
    srv.cfg = cfg
    print("HTTP gateway stand-in listening on 127.0.0.1:%d, writing %s" % (srv.server_address[1], cfg.out), flush=True)
    srv.serve_forever()
