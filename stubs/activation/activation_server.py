#!/usr/bin/env python3
"""Stand-in for the activation server that NAVService's writereg (message 19) asks.

The real server is not part of this repository. This one listens on 127.0.0.1 (port 8370,
or the first argument), reads one request line per connection and always refuses it.
Start: python3 stubs/activation/activation_server.py [port]
"""
import socket
import sys

port = int(sys.argv[1]) if len(sys.argv) > 1 else 8370
srv = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
srv.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
srv.bind(("127.0.0.1", port))
srv.listen(5)
while True:
    conn, _ = srv.accept()
    with conn:
        conn.settimeout(5)
        try:
            conn.makefile("rb").readline()
            conn.sendall(b"REFUSED\r\n")
        except OSError:
            pass
