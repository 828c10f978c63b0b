"""Stands in for an OAuth 1.0 service provider (RFC 5849, HMAC-SHA1, with the session extension's
oauth_session_handle for renewing tokens) for the refresh-token mode. No served package offers one.

    python3 oauth1_server.py CONSUMER_KEY:CONSUMER_SECRET [...]

Listens on 127.0.0.1 on a free port. For each consumer it opens one session, as though its user
had already granted access (the program cannot do that interactive step), and prints
"port=N" and then "KEY oauth_token=... oauth_token_secret=... oauth_session_handle=..." lines.
POST /access_token with oauth_token and oauth_session_handle, signed with the consumer secret and
the token secret, answers a new token and token secret in the form-urlencoded body. GET or POST
/resource, a protected resource, answers consumer=KEY to a request signed for its own method, also
two-legged (an empty oauth_token, signed with the consumer secret alone). A request
whose signature, consumer, token, session, timestamp or nonce fails is refused with 401 and
oauth_problem=... (the problem-reporting extension).
"""
import base64
import hashlib
import hmac
import secrets
import sys
import time
import urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

CONSUMERS = {}   # consumer key -> consumer secret
TOKENS = {}      # token -> (consumer key, token secret, session handle)
SESSIONS = {}    # session handle -> current token
NONCES = set()   # (consumer key, timestamp, nonce)
EXPIRES_IN = 3600


def encode(value):
    """RFC 5849 §3.6: everything but ALPHA, DIGIT, "-", ".", "_" and "~" percent-encoded."""
    return urllib.parse.quote(value, safe="-._~")


def signature(method, url, params, consumer_secret, token_secret):
    """RFC 5849 §3.4.1 base string signed with HMAC-SHA1 (§3.4.2)."""
    pairs = sorted((encode(k), encode(v)) for k, v in params if k != "oauth_signature")
    normalized = "&".join("%s=%s" % p for p in pairs)
    base = "&".join([method.upper(), encode(url), encode(normalized)])
    key = encode(consumer_secret) + "&" + encode(token_secret or "")
    return base64.b64encode(hmac.new(key.encode(), base.encode(), hashlib.sha1).digest()).decode()


def open_session(consumer_key, session=None):
    token, token_secret = secrets.token_urlsafe(16), secrets.token_urlsafe(16)
    session = session or secrets.token_urlsafe(16)
    TOKENS[token] = (consumer_key, token_secret, session)
    SESSIONS[session] = token
    return token, token_secret, session


class Handler(BaseHTTPRequestHandler):
    def log_message(self, *args):
        pass

    def reply(self, status, fields):
        data = urllib.parse.urlencode(fields).encode()
        self.send_response(status)
        self.send_header("Content-Type", "application/x-www-form-urlencoded")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        split = urllib.parse.urlsplit(self.path)
        length = int(self.headers.get("Content-Length") or 0)
        params = urllib.parse.parse_qsl(split.query, keep_blank_values=True)
        if self.headers.get("Content-Type", "").startswith("application/x-www-form-urlencoded"):
            params += urllib.parse.parse_qsl(self.rfile.read(length).decode(), keep_blank_values=True)
        auth = self.headers.get("Authorization", "")
        if auth.startswith("OAuth "):
            for item in auth[6:].split(","):
                name, _, value = item.strip().partition("=")
                if name != "realm":
                    params.append((urllib.parse.unquote(name), urllib.parse.unquote(value.strip('"'))))
        p = dict(params)

        if split.path not in ("/access_token", "/resource"):
            return self.reply(404, {"oauth_problem": "not_found"})
        consumer_key = p.get("oauth_consumer_key")
        if consumer_key not in CONSUMERS:
            return self.reply(401, {"oauth_problem": "consumer_key_unknown"})
        if p.get("oauth_signature_method") != "HMAC-SHA1":
            return self.reply(400, {"oauth_problem": "signature_method_rejected"})
        try:
            timestamp = int(p.get("oauth_timestamp", ""))
        except ValueError:
            return self.reply(400, {"oauth_problem": "parameter_absent", "oauth_parameters_absent": "oauth_timestamp"})
        if abs(time.time() - timestamp) > 600:
            return self.reply(401, {"oauth_problem": "timestamp_refused"})
        token = p.get("oauth_token", "")
        if token == "" and split.path == "/resource":
            token_secret = ""
        elif token not in TOKENS or TOKENS[token][0] != consumer_key:
            return self.reply(401, {"oauth_problem": "token_rejected"})
        else:
            _, token_secret, session = TOKENS[token]

        host = self.headers.get("Host", "%s:%d" % self.server.server_address).lower()
        url = "http://" + (host[:-3] if host.endswith(":80") else host) + split.path
        expected = signature(self.command, url, params, CONSUMERS[consumer_key], token_secret)
        if not hmac.compare_digest(expected, p.get("oauth_signature", "")):
            return self.reply(401, {"oauth_problem": "signature_invalid"})
        nonce = (consumer_key, timestamp, p.get("oauth_nonce", ""))
        if nonce in NONCES:
            return self.reply(401, {"oauth_problem": "nonce_used"})
        NONCES.add(nonce)
        if split.path == "/resource":
            return self.reply(200, {"consumer": consumer_key})

        if p.get("oauth_session_handle") != session or SESSIONS.get(session) != token:
            return self.reply(401, {"oauth_problem": "permission_denied"})
        del TOKENS[token]
        token, token_secret, session = open_session(consumer_key, session)
        self.reply(200, {"oauth_token": token, "oauth_token_secret": token_secret,
                         "oauth_session_handle": session, "oauth_expires_in": EXPIRES_IN})

    do_GET = do_POST


def main():
    server = ThreadingHTTPServer(("127.0.0.1", 0), Handler)
    print("port=%d" % server.server_address[1])
    for arg in sys.argv[1:]:
        key, secret = arg.split(":", 1)
        CONSUMERS[key] = secret
        token, token_secret, session = open_session(key)
        print("%s oauth_token=%s oauth_token_secret=%s oauth_session_handle=%s" % (key, token, token_secret, session))
    sys.stdout.flush()
    server.serve_forever()


if __name__ == "__main__":
    main()
