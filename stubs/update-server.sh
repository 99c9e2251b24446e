#!/usr/bin/env bash
# Stand-in for the update server: packs the built main-program stand-in into the archive
# under the built-in link's path (Global-Access/LastedVersionFiles.zip) and serves it on
# 127.0.0.1 with Python's http.server. Usage: update-server.sh [port] (default 8000).
set -e
root=$(mktemp -d)
mkdir "$root/Global-Access"
cd "$(dirname "$0")/bin/Debug/net48"
python3 -m zipfile -c "$root/Global-Access/LastedVersionFiles.zip" "Global Access.exe"
exec python3 -m http.server --bind 127.0.0.1 --directory "$root" "${1:-8000}"
