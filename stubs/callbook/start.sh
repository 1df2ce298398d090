#!/usr/bin/env bash
# STAND-IN start script for the online callbook servers (see CallbookStub.vb). As root it makes a
# local CA and a server certificate for the five host names (in a temporary folder, nothing
# committed), installs the CA (update-ca-certificates; Debian's ca-certificates-mono hook refreshes
# Mono's store), points the names at 127.0.0.1 in /etc/hosts, builds the stand-in and starts it
# on 127.0.0.1:443, then waits until it answers.
set -euo pipefail
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
names="callbook.example radio-backup.example lookup2.callbook.example lookup3.callbook.example files.backup.example"
work=$(mktemp -d /tmp/callbook-standin.XXXXXX)
cd "$work"

openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 30 \
  -subj "/CN=Callbook stand-in CA $(date +%s%N)" 2>/dev/null
openssl req -newkey rsa:2048 -nodes -keyout server.key -out server.csr -subj "/CN=callbook.example" 2>/dev/null
san=$(for n in $names; do printf 'DNS:%s,' "$n"; done)
printf 'subjectAltName=%s\nextendedKeyUsage=serverAuth\n' "${san%,}" > server.ext
openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -out server.crt -days 30 \
  -extfile server.ext 2>/dev/null
openssl pkcs12 -export -out server.pfx -inkey server.key -in server.crt -passout pass: \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 2>/dev/null
cp ca.crt /usr/local/share/ca-certificates/callbook-standin.crt
update-ca-certificates >/dev/null 2>&1

for n in $names; do
  grep -qE "^127\.0\.0\.1[[:space:]]+$n\$" /etc/hosts || echo "127.0.0.1 $n" >> /etc/hosts
done

dotnet build -nologo -v q -c Release -o "$work/bin" "$here/CallbookStub.vbproj" >/dev/null
pkill -f CallbookStub.exe 2>/dev/null || true
nohup mono "$work/bin/CallbookStub.exe" "$here/callbook.csv" "$work/server.pfx" > "$work/stub.log" 2>&1 &
for _ in $(seq 1 60); do
  if curl -sf "https://callbook.example/aa/proxy.php?callsign=YB0STB" >/dev/null; then
    echo "callbook stand-in running on 127.0.0.1:443 (log: $work/stub.log)"
    exit 0
  fi
  sleep 1
done
echo "callbook stand-in did not answer; log: $work/stub.log" >&2
cat "$work/stub.log" >&2
exit 1
