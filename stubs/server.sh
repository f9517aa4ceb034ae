#!/usr/bin/env bash
# Starts the stand-in for the update and launcher servers (server.py) on the folder given, stubs/www by
# default. As root it first makes a throwaway CA and a certificate for both host names, trusts the CA with
# update-ca-certificates (ca-certificates-mono hands it on to Mono) and points both names at 127.0.0.1.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
folder=${1:-$here/www}
certs=/var/lib/pcl-client-stub
if [ ! -f "$certs/server.crt" ]; then
  mkdir -p "$certs" && cd "$certs"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=PCL Client stand-in CA" -keyout ca.key -out ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=updates.example" -keyout server.key -out server.csr 2>/dev/null
  printf 'subjectAltName=DNS:updates.example,DNS:launcher.example\n' > san.ext
  openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -extfile san.ext -out server.crt 2>/dev/null
  cp ca.crt /usr/local/share/ca-certificates/pcl-client-stub.crt
  update-ca-certificates >/dev/null
fi
grep -q 'updates.example' /etc/hosts || echo '127.0.0.1 updates.example launcher.example' >> /etc/hosts
exec python3 "$here/server.py" "$folder" "$certs/server.crt" "$certs/server.key"
