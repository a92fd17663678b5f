#!/usr/bin/env bash
# Builds the site and serves it on http://127.0.0.1:8080/ with fastcgi-mono-server4 behind nginx.
set -e
cd "$(dirname "$0")"
if ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null; then
   apt-get update && apt-get install -y mono-devel mono-fastcgi-server4 nginx-light
fi
dotnet build src
setsid fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 </dev/null >/tmp/tsaclient-fastcgi.log 2>&1 &
nginx -e /tmp/tsaclient-nginx.log -p "$PWD" -c nginx.conf
