#!/usr/bin/env bash
# Installs what building, starting and testing the back end need, when it is missing: Mono (the
# .NET Framework runtime, also for the net48 tests), its FastCGI host and nginx, and a local CA with
# a certificate for 127.0.0.1 that the PayZone stand-in serves over HTTPS.
set -euo pipefail
packages=(mono-complete ca-certificates-mono mono-fastcgi-server4 nginx-light openssl ca-certificates curl)
missing=()
for p in "${packages[@]}"; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q "install ok installed" || missing+=("$p")
done
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends "${missing[@]}"
fi

tls=/etc/backend-stubs/tls
ca=/usr/local/share/ca-certificates/backend-stubs-ca.crt
if [ ! -f "$tls/server.crt" ] || [ ! -f "$ca" ]; then
  mkdir -p "$tls"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Back end stand-ins CA" \
    -keyout "$tls/ca.key" -out "$tls/ca.crt" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=127.0.0.1" \
    -keyout "$tls/server.key" -out "$tls/server.csr" 2>/dev/null
  printf 'subjectAltName=IP:127.0.0.1\nbasicConstraints=CA:FALSE\nextendedKeyUsage=serverAuth\n' > "$tls/ext.cnf"
  openssl x509 -req -in "$tls/server.csr" -CA "$tls/ca.crt" -CAkey "$tls/ca.key" -CAcreateserial \
    -days 3650 -extfile "$tls/ext.cnf" -out "$tls/server.crt" 2>/dev/null
  cp "$tls/ca.crt" "$ca"
  update-ca-certificates >/dev/null
fi
