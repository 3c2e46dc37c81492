#!/usr/bin/env python3
"""Stand-in for a Keycloak server, for development and tests only.

An HTTP listener on 127.0.0.1 with the OpenID Connect endpoints the panel uses, for any realm:
token (password grant against a JSON file of users; each grant opens a session), token
introspection (active while that session lives) and end-session (ends it and redirects to
post_logout_redirect_uri); and the admin call that signs a user out of all sessions.

usage: server.py PORT USERS.json
"""
import json, re, secrets, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlparse

SESSIONS, LOCK = {}, threading.Lock()
OIDC = r"^/realms/[^/]+/protocol/openid-connect/"


class Handler(BaseHTTPRequestHandler):
    def reply(self, code, document, headers=()):
        data = json.dumps(document).encode("utf-8")
        self.send_response(code)
        for name, value in headers:
            self.send_header(name, value)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        path = urlparse(self.path).path
        form = {k: v[0] for k, v in parse_qs(self.rfile.read(int(self.headers.get("Content-Length", 0))).decode()).items()}
        if re.match(OIDC + "token$", path):
            with open(sys.argv[2], encoding="utf-8") as f:
                users = json.load(f)
            if form.get("grant_type") != "password" or users.get(form.get("username")) != form.get("password"):
                return self.reply(401, {"error": "invalid_grant", "error_description": "Invalid user credentials"})
            token = secrets.token_urlsafe(24)
            with LOCK:
                SESSIONS[token] = form["username"]
            return self.reply(200, {"access_token": token, "id_token": token, "token_type": "Bearer", "expires_in": 300})
        if re.match(OIDC + "token/introspect$", path):
            with LOCK:
                user = SESSIONS.get(form.get("token"))
            return self.reply(200, {"active": True, "username": user} if user else {"active": False})
        match = re.match(r"^/admin/realms/[^/]+/users/([^/]+)/logout$", path)
        if match:
            with LOCK:
                for token in [t for t, u in SESSIONS.items() if u == match.group(1)]:
                    del SESSIONS[token]
            return self.reply(204, {})
        self.reply(404, {"error": "not found"})

    def do_GET(self):
        url = urlparse(self.path)
        if not re.match(OIDC + "logout$", url.path):
            return self.reply(404, {"error": "not found"})
        query = {k: v[0] for k, v in parse_qs(url.query).items()}
        with LOCK:
            SESSIONS.pop(query.get("id_token_hint"), None)
        target = query.get("post_logout_redirect_uri")
        self.reply(302 if target else 200, {}, [("Location", target)] if target else [])


if __name__ == "__main__":
    print("Keycloak stand-in on 127.0.0.1:%s" % sys.argv[1], flush=True)
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
