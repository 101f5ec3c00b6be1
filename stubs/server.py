# Stand-in for the update server: serves a folder over HTTP on loopback, whatever host name a request names,
# so the updater reaches it through http_proxy.  Use: python3 server.py PORT FOLDER
import functools, http.server, sys, urllib.parse


class Gestore(http.server.SimpleHTTPRequestHandler):
    def translate_path(self, path):
        return super().translate_path(urllib.parse.urlsplit(path).path)


porta, cartella = int(sys.argv[1]), sys.argv[2]
http.server.ThreadingHTTPServer(("127.0.0.1", porta), functools.partial(Gestore, directory=cartella)).serve_forever()
