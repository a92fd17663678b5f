#!/usr/bin/env bash
# End to end: starts the site, posts an openssl time-stamp query, verifies the reply, then stops it.
set -e
cd "$(dirname "$0")/.."
./start.sh >/dev/null
trap 'nginx -p "$PWD" -c nginx.conf -s stop; pkill -f fastcgi-mono-server4' EXIT
t=$(mktemp -d)
echo "time-stamp me" > "$t/data"
openssl ts -query -data "$t/data" -sha256 -cert -out "$t/q.tsq" 2>/dev/null
for i in $(seq 60); do
   code=$(curl -s -o "$t/reply" -w '%{http_code}' -H "Content-Type: application/timestamp-query" --data-binary @"$t/q.tsq" http://127.0.0.1:8080/Default.aspx || true)
   [ "$code" = 200 ] && break
   sleep 1
done
openssl ts -verify -data "$t/data" -in "$t/reply" -CAfile stubs/Pfx/test.crt 2>/dev/null
[ "$(curl -s -X POST --data-binary @/dev/null http://127.0.0.1:8080/Default.aspx)" = "Posted binary empty" ]
echo "site: time-stamp reply verified, empty post answered"
