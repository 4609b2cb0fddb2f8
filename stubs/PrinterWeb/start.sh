#!/bin/sh
# Printer web pages stand-in: serves the static pages under site/ (home, status, supplies, a folder page,
# a stylesheet and an image) with Python's http.server on 127.0.0.1, port 80 unless given.
# Usage: start.sh [PORT]   (runs in the foreground; port 80 needs root)
cd "$(dirname "$0")/site" && exec python3 -m http.server "${1:-80}" --bind 127.0.0.1
