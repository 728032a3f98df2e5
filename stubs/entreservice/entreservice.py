"""Stand-in for the entreservice SOAP web service that ManagedClass calls through its generated
client (se/ralvitra/dataservice/Reference.vb). It is not the real service: it answers the three
operations ManagedClass uses (badbwebstp004, GetBawebErr, GetBawebRet) as SOAP 1.1
document/literal wrapped, in the binding's namespace, on a loopback port.

FOLDER holds users.txt (one "user:password" a line) and a folder for each user, where the
service keeps the files it receives, baweb.ret and baweb.err. Function SCRNR is, in the
stand-in, a receipt of the request written to the out file and to baweb.ret.

    python3 entreservice.py PORT FOLDER
"""
import os
import sys
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

NS = "http://entreservice.ixnevo.se"
SOAP = "http://schemas.xmlsoap.org/soap/envelope/"
FOLDER = sys.argv[2] if len(sys.argv) > 2 else "."


def user_folder(uid):
    return os.path.join(FOLDER, os.path.basename(uid or "-"))


def read(path, missing):
    try:
        with open(path, encoding="utf-8") as f:
            return f.read()
    except FileNotFoundError:
        return missing


def write(path, text):
    with open(path, "w", encoding="utf-8") as f:
        f.write(text)


def users():
    lines = read(os.path.join(FOLDER, "users.txt"), "").splitlines()
    return dict(line.strip().split(":", 1) for line in lines if ":" in line)


def login_error(uid, pwd):
    """The reason a user may not log in, or None."""
    return None if users().get(uid) == pwd else "Error - wrong user or password"


def badbwebstp004(UID, PWD, strInFileName, strOutFileName, strData, SCRNR):
    folder = user_folder(UID)
    if UID in users():
        os.makedirs(folder, exist_ok=True)
    reason = login_error(UID, PWD) or (None if strData else "Error - no data received")
    if reason:
        if os.path.isdir(folder):
            write(os.path.join(folder, "baweb.err"), reason)
        return reason
    write(os.path.join(folder, os.path.basename(strInFileName)), strData)
    if os.path.exists(os.path.join(folder, "baweb.err")):
        os.remove(os.path.join(folder, "baweb.err"))
    receipt = "Function %s: %s received, %d lines" % (SCRNR, strInFileName, len(strData.splitlines()))
    for name in (os.path.basename(strOutFileName), "baweb.ret"):
        if name:
            write(os.path.join(folder, name), receipt)
    return receipt


def GetBawebErr(UID, PWD):
    return login_error(UID, PWD) or read(os.path.join(user_folder(UID), "baweb.err"), "Error - baweb.err Not found")


def GetBawebRet(UID, PWD):
    return login_error(UID, PWD) or read(os.path.join(user_folder(UID), "baweb.ret"), "Error - baweb.ret Not found")


OPERATIONS = {f.__name__: f for f in (badbwebstp004, GetBawebErr, GetBawebRet)}


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        try:
            call = ET.fromstring(body).find("{%s}Body" % SOAP)[0]
            name = call.tag.split("}")[-1]
            args = {child.tag.split("}")[-1]: child.text or "" for child in call}
            result = OPERATIONS[name](**args)
            status, xml = 200, ("<%sResponse xmlns=\"%s\"><%sResult>%s</%sResult></%sResponse>"
                                % (name, NS, name, escape(result), name, name))
        except Exception as e:
            status, xml = 500, ("<soap:Fault><faultcode>soap:Client</faultcode><faultstring>%s</faultstring></soap:Fault>"
                                % escape(repr(e)))
        answer = ("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"%s\"><soap:Body>%s"
                  "</soap:Body></soap:Envelope>" % (SOAP, xml)).encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(answer)))
        self.end_headers()
        self.wfile.write(answer)


if __name__ == "__main__":
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
