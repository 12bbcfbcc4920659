#!/usr/bin/env python3
"""
Stand-in for BrasaVik's registration (licence) server, and for the address its internet check opens. The program's
settings InternetCheckAddress and RegistrationAddress (App.config) point here. It listens on 127.0.0.1 only and
always refuses a licence.

  GET  /           200: the internet check finds a connection.
  POST /register   form (email, regcode, fingerprint, ukey, pid, os): answers "DISABLED|email|regcode|YYYY|M|D", the
                   program's refusal format (a status other than VALID, with an expiry date a year ahead).
usage: licence.py PORT
"""
import sys
from datetime import date
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import parse_qs


class Handler(BaseHTTPRequestHandler):
    def answer(self, text):
        body = text.encode("ascii", "replace")
        self.send_response(200)
        self.send_header("Content-Type", "text/plain")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        self.answer("OK")

    def do_POST(self):
        form = parse_qs(self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("ascii", "replace"))
        expiry = date.today().replace(year=date.today().year + 1)
        fields = [form.get("email", [""])[0], form.get("regcode", [""])[0]]
        self.answer("|".join(["DISABLED"] + fields + [str(expiry.year), str(expiry.month), str(expiry.day)]))

    def log_message(self, *args):
        pass


if __name__ == "__main__":
    HTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
