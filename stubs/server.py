# Stand-in for the update server (updates.example) and the launcher server (launcher.example): serves the
# files of one folder over HTTPS on 127.0.0.1:443, files only, 404 for anything else.
# Usage: python3 server.py FOLDER CERT KEY
import functools
import http.server
import os
import ssl
import sys


class Files(http.server.SimpleHTTPRequestHandler):
    def send_head(self):
        if not os.path.isfile(self.translate_path(self.path)):
            self.send_error(404)
            return None
        return super().send_head()


folder, cert, key = sys.argv[1:4]
server = http.server.ThreadingHTTPServer(("127.0.0.1", 443), functools.partial(Files, directory=folder))
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(cert, key)
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()
