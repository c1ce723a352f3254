#!/bin/sh
# Web stand-in setup (idempotent): makes, on this machine only, a certificate authority and a server certificate for the
# https hosts the suite calls, and has Mono trust the authority. Nothing here is committed: the keys live in $WEBSTANDIN_HOME.
set -e
WEBSTANDIN_HOME="${WEBSTANDIN_HOME:-$HOME/.webstandin}"
mkdir -p "$WEBSTANDIN_HOME"
cd "$WEBSTANDIN_HOME"
HOSTS="vendor.example api.example shopservice.example api.shopservice.example shopservices.example mediastore.example images.example
 media.example download.example downloads.example www.updates.example shortener-one.example shortener-two.example
 shortener-three.example stats.example vehhist.example mpi-stats.example statustracker.example portal.example
 my.cymerio.com www.mycarcarerewards.com www.mccrdev.com"
if [ ! -f server.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Web stand-in local authority" \
    -keyout ca.key -out ca.crt -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" 2>/dev/null
  SAN=$(for h in $HOSTS; do printf 'DNS:%s,' "$h"; done)"DNS:*.example,IP:127.0.0.1"
  openssl req -newkey rsa:2048 -nodes -subj "/CN=web-stand-in" -keyout server.key -out server.csr 2>/dev/null
  printf 'subjectAltName=%s\nextendedKeyUsage=serverAuth\nbasicConstraints=CA:FALSE\n' "$SAN" > server.ext
  openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -sha256 -extfile server.ext -out server.crt 2>/dev/null
  # Mono reads PKCS#12 only with the older algorithms
  openssl pkcs12 -export -inkey server.key -in server.crt -certfile ca.crt -out server.pfx -passout pass: \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi
# Trust the authority: the system bundle, then Mono's own store (cert-sync reads the bundle)
MONO_TRUST="/usr/share/.mono/new-certs/Trust/$(openssl x509 -in ca.crt -noout -subject_hash).0"
if ! cmp -s ca.crt /usr/local/share/ca-certificates/webstandin.crt 2>/dev/null || [ ! -f "$MONO_TRUST" ]; then
  cp ca.crt /usr/local/share/ca-certificates/webstandin.crt
  update-ca-certificates >/dev/null 2>&1
  cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1 || cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
fi
