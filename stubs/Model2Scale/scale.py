#!/usr/bin/env python3
"""Stand-in for a model 2 scale, for runs without one: listens on TCP port 2000 of each address
named on the command line, answers every frame that arrives so that the sender goes on, and
prints each frame's length and bytes in hex.

    python3 stubs/Model2Scale/scale.py 127.0.0.20 [127.0.0.21 ...]
"""
import socket
import sys
import threading


def serve(connection, address):
    with connection:
        while True:
            try:
                frame = connection.recv(65536)
            except OSError:
                break
            if not frame:
                break
            print(f"{address} {len(frame)} bytes: {frame.hex(' ')}", flush=True)
            try:
                connection.sendall(b"\x06")
            except OSError:
                break


def listen(address):
    server = socket.create_server((address, 2000))
    while True:
        connection, _ = server.accept()
        threading.Thread(target=serve, args=(connection, address), daemon=True).start()


if __name__ == "__main__":
    for address in sys.argv[1:]:
        threading.Thread(target=listen, args=(address,), daemon=True).start()
    print("model 2 scale stand-in on port 2000 of", " ".join(sys.argv[1:]), flush=True)
    threading.Event().wait()
