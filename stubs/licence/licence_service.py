#!/usr/bin/env python3
"""Stand-in for the licence web service (valnetec.RainbowShoppingcart), which is not to be had here.

A small SOAP 1.1 service with the same namespace and operations that always refuses:
FastRegister answers {"False", reason} and GetUrlHashCode answers a SOAP fault.
Usage: licence_service.py [port]  (listens on 127.0.0.1; RainbowCart's web.config points at it).
"""
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

NS = 'http://tempuri.org/Pos.ec/RainbowShoppingcart'
REASON = '授權伺服器拒絕註冊：此序號無效。'
ENVELOPE = ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope '
            'xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>%s</soap:Body></soap:Envelope>')


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        self.rfile.read(int(self.headers.get('Content-Length') or 0))
        if self.headers.get('SOAPAction', '').strip('"') == NS + '/FastRegister':
            status, body = 200, ('<FastRegisterResponse xmlns="%s"><FastRegisterResult><string>False</string>'
                                 '<string>%s</string></FastRegisterResult></FastRegisterResponse>' % (NS, REASON))
        else:
            status, body = 500, ('<soap:Fault><faultcode>soap:Server</faultcode>'
                                 '<faultstring>%s</faultstring></soap:Fault>' % REASON)
        data = (ENVELOPE % body).encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)


ThreadingHTTPServer(('127.0.0.1', int(sys.argv[1]) if len(sys.argv) > 1 else 8091), Handler).serve_forever()
