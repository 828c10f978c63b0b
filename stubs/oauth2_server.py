"""Stands in for an OAuth 2.0 authorization server (RFC 6749 token endpoint, RFC 7009 revocation)
for the get-token, refresh-token and revoke-token modes. The npm package oauth2-mock-server
checks no client credentials and revokes nothing, so it cannot show those jobs failing.

    python3 oauth2_server.py CLIENT_ID:CLIENT_SECRET [...]

Listens on 127.0.0.1 on a free port and prints "port=N" once ready. Tokens live in memory.
POST /token   grant_type=client_credentials | refresh_token (the refresh token is rotated);
              this server also hands a refresh token to client_credentials, so it can be renewed.
POST /revoke  token=<refresh or access token>; a revoked refresh token takes its access token.
The client authenticates with HTTP Basic or client_id and client_secret in the body.
"""
import base64
import hmac
import json
import secrets
import sys
import urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

CLIENTS = {}          # client_id -> client_secret
ACCESS = {}           # access token -> client_id
REFRESH = {}          # refresh token -> (client_id, access token)
EXPIRES_IN = 3600


class Handler(BaseHTTPRequestHandler):
    def log_message(self, *args):
        pass

    def reply(self, status, body=None, headers=()):
        data = b"" if body is None else json.dumps(body).encode()
        self.send_response(status)
        self.send_header("Content-Type", "application/json")
        self.send_header("Cache-Control", "no-store")
        for name, value in headers:
            self.send_header(name, value)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def client(self, form):
        """The client_id when its credentials are right (RFC 6749 §2.3.1), else None."""
        client_id, secret = form.get("client_id"), form.get("client_secret")
        auth = self.headers.get("Authorization", "")
        if auth.startswith("Basic "):
            try:
                pair = base64.b64decode(auth[6:]).decode()
                client_id, secret = [urllib.parse.unquote_plus(s) for s in pair.split(":", 1)]
            except ValueError:
                return None
        known = CLIENTS.get(client_id)
        if known is None or secret is None or not hmac.compare_digest(known, secret):
            return None
        return client_id

    def issue(self, client_id, scope):
        access, refresh = secrets.token_urlsafe(24), secrets.token_urlsafe(24)
        ACCESS[access] = client_id
        REFRESH[refresh] = (client_id, access)
        body = {"access_token": access, "token_type": "Bearer", "expires_in": EXPIRES_IN,
                "refresh_token": refresh}
        if scope:
            body["scope"] = scope
        return body

    def do_POST(self):
        length = int(self.headers.get("Content-Length") or 0)
        text = self.rfile.read(length).decode()
        form = dict(urllib.parse.parse_qsl(text, keep_blank_values=True))
        form.update(dict(urllib.parse.parse_qsl(urllib.parse.urlsplit(self.path).query)))
        path = urllib.parse.urlsplit(self.path).path

        if path not in ("/token", "/revoke"):
            return self.reply(404, {"error": "not_found"})
        client_id = self.client(form)
        if client_id is None:
            return self.reply(401, {"error": "invalid_client", "error_description": "Client authentication failed"},
                              [("WWW-Authenticate", 'Basic realm="oauth2"')])

        if path == "/revoke":
            token = form.get("token", "")
            if token in REFRESH and REFRESH[token][0] == client_id:
                ACCESS.pop(REFRESH.pop(token)[1], None)
            elif ACCESS.get(token) == client_id:
                del ACCESS[token]
            # RFC 7009 §2.2: an unknown token is answered with 200 too.
            return self.reply(200)

        grant = form.get("grant_type")
        if grant == "client_credentials":
            return self.reply(200, self.issue(client_id, form.get("scope")))
        if grant == "refresh_token":
            old = REFRESH.get(form.get("refresh_token", ""))
            if old is None or old[0] != client_id:
                return self.reply(400, {"error": "invalid_grant", "error_description": "Unknown or revoked refresh token"})
            del REFRESH[form["refresh_token"]]
            ACCESS.pop(old[1], None)
            return self.reply(200, self.issue(client_id, form.get("scope")))
        return self.reply(400, {"error": "unsupported_grant_type"})


def main():
    for arg in sys.argv[1:]:
        client_id, secret = arg.split(":", 1)
        CLIENTS[client_id] = secret
    server = ThreadingHTTPServer(("127.0.0.1", 0), Handler)
    print("port=%d" % server.server_address[1], flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
