#!/usr/bin/env python3
"""Stand-in for the program's server (the sign-in, worker-package, RSS, flight and watch
services), on 127.0.0.1 at the port given on the command line.

Every answer is computed from the request and stubs/data.json. The session is a trial user
that has never paid. The worker package is a zip built in memory at start from the data's
worker files.
"""
import datetime, hashlib, io, json, os, secrets, sys, zipfile
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlparse

with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), "data.json"), encoding="utf-8") as f:
    DATA = json.load(f)

buffer = io.BytesIO()
with zipfile.ZipFile(buffer, "w") as package:
    for name, content in DATA["worker"]["files"].items():
        package.writestr(name, content if isinstance(content, str) else json.dumps(content))
PACKAGE = buffer.getvalue()
SESSIONS = set()


class Handler(BaseHTTPRequestHandler):
    def log_message(self, format, *args):
        pass

    def send(self, status, body, kind="application/json"):
        if kind == "application/json":
            body = json.dumps(body).encode()
        self.send_response(status)
        self.send_header("Content-Type", kind)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        url = urlparse(self.path)
        query = {k: v[0] for k, v in parse_qs(url.query, keep_blank_values=True).items()}
        if url.path == "/session":
            token = secrets.token_hex(16)
            SESSIONS.add(token)
            return self.send(200, {"Id": token, "user_subscription_expired_at": None,
                                   "user_location_name": DATA["user"]["location"], "IsTrial": True,
                                   "locale": {"CheckinDate": datetime.date.today().isoformat()}})
        if query.get("session") not in SESSIONS:
            return self.send(401, {"error": "no such session"})
        route = getattr(self, "get_" + url.path.strip("/").replace("/", "_"), None)
        if route is None:
            return self.send(404, {"error": "no such address"})
        try:
            route(query)
        except (KeyError, ValueError) as error:
            self.send(400, {"error": "bad request: %s" % error})

    def get_package(self, query):
        self.send(200, {"length": len(PACKAGE), "attributes": {
            "PackageId": DATA["worker"]["package_id"], "MD5": hashlib.md5(PACKAGE).hexdigest()}})

    def get_package_data(self, query):
        if query["package"] != DATA["worker"]["package_id"]:
            return self.send(404, {"error": "no such package"})
        offset, count = int(query["offset"]), int(query["count"])
        if offset < 0 or count < 0 or offset + count > len(PACKAGE):
            return self.send(416, {"error": "range past the end of the package"})
        self.send(200, PACKAGE[offset:offset + count], "application/octet-stream")

    def section(self, query):
        """The section named by key (empty for every section); KeyError for an unknown one."""
        key = query.get("key")
        if key and key not in [s["Name"] for s in DATA["rss"]["sections"]]:
            raise KeyError(key)
        return key

    def get_rss_sections(self, query):
        self.section(query)
        sections = DATA["rss"]["sections"]
        self.send(200, {"HasItems": bool(sections), "Items": sections})

    def get_rss_items(self, query):
        key = self.section(query)
        page, size = int(query["page"]), int(query["size"])
        items = [i for i in DATA["rss"]["items"] if not key or i["Section"] == key]
        self.send(200, {"Items": items[page * size:(page + 1) * size]})

    def get_flights(self, query):
        route = [f for f in DATA["flights"] if f["From"] == query["from"] and f["To"] == query["to"]]
        self.send(200, {"Dates": sorted({f["Departure"][:10] for f in route}),
                        "Flights": [f for f in route if f["Departure"][:10] == query["date"]]})

    def get_watches(self, query):
        city = query.get("city")
        self.send(200, [w for w in DATA["watches"] if "city" not in query or w["CityId"] == city])


if __name__ == "__main__":
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
