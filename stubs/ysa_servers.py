#!/usr/bin/env python3
"""Stand-in for the service server and the update server the service client talks to (neither
can be had here): one HTTP server on 127.0.0.1 answering /service/... and /update/... as the
client's App.config points.

    python3 ysa_servers.py --port 18080 --release DIR --data DIR [--release-version N] [--required]

--release: the release folder, laid out as under the common application data folder (for example
  YsaService/YSASS-D); Module.xml and the update zips are built from it.
--data: where what the client sends is kept (update reports, uploads) and what it may download
  (a service download sends the file named by the request's function).
The service sign-in is where the product's use is authorized (a licence check): it always
refuses. The update server's licence (DUF010) is always refused too.
"""
import argparse, hashlib, io, os, re, time, urllib.parse, zipfile
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.etree import ElementTree as ET
from xml.sax.saxutils import escape

HTML = "text/html;charset=UTF-8"
args = None


def release_files():
    """(file-path, file-name, full path) of each file of the release folder."""
    found = []
    for root, _, names in os.walk(args.release):
        for name in sorted(names):
            rel = os.path.relpath(root, args.release)
            found.append(("" if rel == "." else rel, name, os.path.join(root, name)))
    return sorted(found)


def md5_file(path):
    with open(path, "rb") as f:
        return hashlib.md5(f.read()).hexdigest()


def module_xml():
    files = "".join(
        "<file-info><file-path>%s</file-path><file-name>%s</file-name><file-version>0</file-version>"
        "<hash>%s</hash></file-info>" % (escape(p), escape(n), md5_file(full))
        for p, n, full in release_files())
    return ('<?xml version="1.0" encoding="UTF-8"?><ysa-soft-version><relese-version>%d</relese-version>'
            "<local-versions><updater-soft-version>1.0</updater-soft-version></local-versions>"
            "<files>%s</files></ysa-soft-version>" % (args.release_version, files)).encode("utf-8")


def zip_of(entries):
    buf = io.BytesIO()
    with zipfile.ZipFile(buf, "w", zipfile.ZIP_DEFLATED) as z:
        for path, name in entries:
            folder = path.strip("\\/").replace("\\", "/")
            if os.path.isfile(os.path.join(args.release, folder, name)):
                z.write(os.path.join(args.release, folder, name), "/".join(x for x in (folder, name) if x))
    return buf.getvalue()


def update_response(status, message="", result=""):
    return ('<?xml version="1.0" encoding="UTF-8"?><YsaUpdateResponse><response><status>%s</status>'
            "<message>%s</message><result>%s</result></response></YsaUpdateResponse>"
            % (status, escape(message), result)).encode("utf-8")


def parse_multipart(body, content_type):
    """Form fields of a multipart body: name -> (value bytes, file name or None)."""
    boundary = re.search(r"boundary=(.+)", content_type).group(1).strip('"').encode()
    fields = {}
    for part in body.split(b"--" + boundary):
        if part.startswith(b"\r\n"):
            part = part[2:]
        if b"\r\n\r\n" not in part:
            continue
        head, value = part.split(b"\r\n\r\n", 1)
        name = re.search(rb'name="([^"]*)"', head)
        filename = re.search(rb'filename="([^"]*)"', head)
        if not name:
            continue
        if value.endswith(b"\r\n"):
            value = value[:-2]
        fields[name.group(1).decode()] = (value, filename.group(1).decode() if filename else None)
    return fields


def keep(kind, text, upload=None):
    os.makedirs(args.data, exist_ok=True)
    with open(os.path.join(args.data, kind + ".log"), "a", encoding="utf-8") as f:
        f.write(time.strftime("%Y-%m-%d %H:%M:%S ") + text + "\n")
    if upload and upload[1]:
        os.makedirs(os.path.join(args.data, "uploads"), exist_ok=True)
        with open(os.path.join(args.data, "uploads", os.path.basename(upload[1])), "wb") as f:
            f.write(upload[0])


class Handler(BaseHTTPRequestHandler):
    def log_message(self, fmt, *a):
        pass

    def send(self, body, content_type=HTML, filename=None, code=200):
        self.send_response(code)
        self.send_header("Content-Type", content_type)
        if filename:
            self.send_header("Content-Disposition", 'attachment; filename="%s"' % filename)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def read_body(self):
        if self.headers.get("Transfer-Encoding", "").lower() == "chunked":
            body = b""
            while True:
                size = int(self.rfile.readline().strip(), 16)
                if size == 0:
                    self.rfile.readline()
                    return body
                body += self.rfile.read(size)
                self.rfile.readline()
        return self.rfile.read(int(self.headers.get("Content-Length", 0)))

    def fields(self):
        body = self.read_body()
        ctype = self.headers.get("Content-Type", "")
        if ctype.startswith("multipart/form-data"):
            return parse_multipart(body, ctype)
        return {k: (v[0].encode(), None) for k, v in urllib.parse.parse_qs(body.decode("utf-8"), keep_blank_values=True).items()}

    def do_GET(self):
        self.do_POST()

    def do_POST(self):
        parts = [p for p in urllib.parse.urlparse(self.path).path.split("/") if p]
        form = self.fields() if self.command == "POST" else {}
        text = lambda k: form.get(k, (b"", None))[0].decode("utf-8", "replace")
        if len(parts) == 2 and parts[1] == "auth":
            return self.send(b"<html><body>SMARTASSIST</body></html>")
        if parts == ["service", "index"]:
            if not text("user") or not text("password"):
                return self.send(b"<html><body>login failed</body></html>")
            return self.send(b"<html><body>user is cannot login serial</body></html>")
        if parts == ["update", "index"]:
            if text("user") and text("password"):
                return self.send(b"<html><body>login complete</body></html>")
            return self.send(b"<html><body>login failed</body></html>")
        if len(parts) == 3 and parts[0] == "update":
            return self.update(ET.fromstring(text("requestXml").strip()), text("requestXml"), form.get("uploadFile"))
        if len(parts) == 3 and parts[0] == "service":
            return self.service(parts[2], text("requestXml").strip(), form.get("uploadFile"))
        self.send(b"not found", code=404)

    def update(self, req, raw, upload):
        function = req.findtext("request/system/function")
        param = req.find("request/param")
        if function == "DUF010":
            return self.send(update_response(1, "no licence for this serial"), "text/xml;charset=UTF-8")
        if function == "DUF020":
            result = ("<relese-version>%d</relese-version><update-required-sc>%s</update-required-sc>"
                      "<update-required-d>%s</update-required-d><update-required-updater>0</update-required-updater>"
                      "<ysas-soft-version>1.0.0</ysas-soft-version><ysad-soft-version>2.1.0</ysad-soft-version>"
                      "<updater-soft-version>1.0</updater-soft-version><module-xml-hash>%s</module-xml-hash>"
                      % (args.release_version, int(args.required), int(args.required), hashlib.md5(module_xml()).hexdigest()))
            return self.send(update_response(0, "", result), "text/xml;charset=UTF-8")
        if function == "DUF030":
            return self.send(update_response(0, "", escape(module_xml().decode("utf-8"))), "text/xml;charset=UTF-8")
        if function == "DUF060":
            return self.send(module_xml(), "application/octet-stream", "Module.xml")
        if function == "DUF070" and args.zip:
            with open(args.zip, "rb") as f:
                return self.send(f.read(), "application/octet-stream", args.zip_name)
        if function in ("DUF040", "DUF070"):
            listed = [(f.findtext("file-path", ""), f.findtext("file-name", ""))
                      for f in (param.iter("file-info") if param is not None else [])]
            return self.send(zip_of(listed), "application/octet-stream", args.zip_name)
        if function == "DUF050":
            return self.send(zip_of([(p, n) for p, n, _ in release_files()]), "application/octet-stream", args.zip_name)
        if function in ("DUF000", "DUF080", "DUF999"):
            keep(function, raw, upload)
            return self.send(update_response(0), "text/xml;charset=UTF-8")
        self.send(update_response(9, "unknown function"), "text/xml;charset=UTF-8")

    def service(self, action, raw, upload):
        req = ET.fromstring(raw)
        if action == "download":
            name = os.path.basename(req.findtext("request/system/function") or "")
            path = os.path.join(args.data, name)
            if not name or not os.path.isfile(path):
                return self.send(b"<html><body>no such file</body></html>", code=404)
            with open(path, "rb") as f:
                return self.send(f.read(), "application/octet-stream", name)
        if action == "upload":
            keep("service-upload", raw, upload)
        info = req.find("info")
        system = req.find("request/system")
        body = ('<?xml version="1.0" encoding="UTF-8"?><YsaResponse>%s<response>%s<status>true</status>'
                "<errorcode>0</errorcode><message></message><result></result></response></YsaResponse>"
                % (ET.tostring(info, "unicode") if info is not None else "",
                   ET.tostring(system, "unicode") if system is not None else ""))
        self.send(body.encode("utf-8"), "text/xml;charset=UTF-8")


def main():
    global args
    p = argparse.ArgumentParser()
    p.add_argument("--port", type=int, default=18080)
    p.add_argument("--release", required=True)
    p.add_argument("--data", required=True)
    p.add_argument("--release-version", type=int, default=2)
    p.add_argument("--required", action="store_true", help="the release says the update is required")
    p.add_argument("--zip-name", default="update.zip", help="as sc.cfg.dir.tmp.update.zip")
    p.add_argument("--zip", help="a zip file to send for DUF070 instead of one built from the release")
    args = p.parse_args()
    server = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    server.serve_forever()


if __name__ == "__main__":
    main()
