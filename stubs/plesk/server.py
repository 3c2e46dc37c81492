#!/usr/bin/env python3
"""Stand-in for a Plesk server, for development and tests only.

An HTTP listener on 127.0.0.1 with the two XML API requests the panel sends (customer and reseller
password change, checked against the admin credentials) and the login_up.php3 sign-in address.
Accounts and their passwords live in a JSON file, which a password change rewrites.

usage: server.py PORT ACCOUNTS.json
"""
import json, sys, threading
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlparse

LOCK = threading.Lock()


def load():
    with open(sys.argv[2], encoding="utf-8") as f:
        return json.load(f)


def answer(operator, status, text=""):
    packet = ET.Element("packet")
    result = ET.SubElement(ET.SubElement(ET.SubElement(packet, operator), "set"), "result")
    ET.SubElement(result, "status").text = status
    if text:
        ET.SubElement(result, "errcode").text = "1013"
        ET.SubElement(result, "errtext").text = text
    return ET.tostring(packet, encoding="unicode")


class Handler(BaseHTTPRequestHandler):
    def reply(self, code, body, kind="text/xml"):
        data = body.encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", kind)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8")
        if urlparse(self.path).path != "/enterprise/control/agent.php":
            return self.reply(404, "not found", "text/plain")
        with LOCK:
            data = load()
            admin = data["admin"]
            if self.headers.get("HTTP_AUTH_LOGIN") != admin["login"] or self.headers.get("HTTP_AUTH_PASSWD") != admin["password"]:
                return self.reply(200, answer("system", "error", "Authentication failed - wrong password."))
            operator = ET.fromstring(body)[0]
            login = operator.findtext("set/filter/login")
            password = operator.findtext("set/values/*/passwd")
            account = data["accounts"].get(login)
            if account is None or account["type"] != operator.tag or not password:
                return self.reply(200, answer(operator.tag, "error", "%s does not exist" % operator.tag))
            account["password"] = password
            with open(sys.argv[2], "w", encoding="utf-8") as f:
                json.dump(data, f, indent=2)
        self.reply(200, answer(operator.tag, "ok"))

    def do_GET(self):
        url = urlparse(self.path)
        if url.path != "/login_up.php3":
            return self.reply(404, "not found", "text/plain")
        query = {k: v[0] for k, v in parse_qs(url.query).items()}
        with LOCK:
            account = load()["accounts"].get(query.get("login_name"))
        if account is None or account["password"] != query.get("passwd"):
            return self.reply(401, "Wrong login or password.", "text/plain")
        self.reply(200, "Signed in as %s" % query["login_name"], "text/plain")


if __name__ == "__main__":
    print("Plesk stand-in on 127.0.0.1:%s" % sys.argv[1], flush=True)
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
