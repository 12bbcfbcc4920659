#!/usr/bin/env python3
"""
Stand-in for the VirusTotal public API v2 that BrasaVik's VirusTotalScanner calls (the program's setting
VirusTotalUrl points the scanner here). It listens on 127.0.0.1 only.

  POST /vtapi/v2/file/scan    multipart form (apikey, file): hashes the file, scans it with its engines and keeps
                              the report; answers the scan JSON (response_code 1, scan_id, sha256, resource, ...).
  POST /vtapi/v2/file/report  form (apikey, resource = md5, sha1 or sha256): the kept report with its scans
                              (detected, version, result, update), total and positives; response_code 0 if unknown.

The engines flag a file that holds the EICAR anti-virus test string. The API key is taken as it comes.
usage: virustotal.py PORT
"""
import hashlib
import json
import re
import sys
import time
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import parse_qs

EICAR = b"X5O!P%@AP[4\\PZX54(P^)7CC)7}$EICAR-STANDARD-ANTIVIRUS-TEST-FILE!$H+H*"
ENGINES = {"ClamAV": "Eicar-Test-Signature", "Kaspersky": "EICAR-Test-File", "Microsoft": "Virus:DOS/EICAR_Test_File",
           "Sophos": "EICAR-AV-Test"}
reports = {}


def scan(content):
    hashes = {name: getattr(hashlib, name)(content).hexdigest() for name in ("md5", "sha1", "sha256")}
    found = EICAR in content
    scans = {name: {"detected": found, "version": "1.0", "result": result if found else None,
                    "update": time.strftime("%Y%m%d")} for name, result in ENGINES.items()}
    report = dict(hashes, scans=scans, scan_id=hashes["sha256"] + "-" + str(int(time.time())),
                  resource=hashes["sha256"], response_code=1, scan_date=time.strftime("%Y-%m-%d %H:%M:%S"),
                  permalink="http://127.0.0.1/file/" + hashes["sha256"], verbose_msg="Scan finished",
                  total=len(scans), positives=sum(s["detected"] for s in scans.values()))
    for value in hashes.values():
        reports[value] = report
    return report


def multipart_file(body, content_type):
    boundary = content_type.split("boundary=", 1)[1].strip().encode()
    for part in body.split(b"--" + boundary):
        head, content = (re.split(rb"\r?\n\r?\n", part, 1) + [b""])[:2]
        if b'name="file"' in head:
            return content[:-2] if content.endswith(b"\r\n") else content
    return b""


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        if self.path.endswith("/file/scan"):
            report = scan(multipart_file(body, self.headers.get("Content-Type", "")))
            answer = {key: report[key] for key in ("scan_id", "sha256", "resource", "permalink")}
            answer.update(response_code=1, verbose_msg="Scan request successfully queued")
        elif self.path.endswith("/file/report"):
            resource = parse_qs(body.decode("ascii", "replace")).get("resource", [""])[0].lower()
            answer = reports.get(resource) or {"response_code": 0, "resource": resource,
                                               "verbose_msg": "The requested resource is not among the finished scans"}
        else:
            self.send_error(404)
            return
        data = json.dumps(answer).encode()
        self.send_response(200)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def log_message(self, *args):
        pass


if __name__ == "__main__":
    HTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
