#!/usr/bin/env bash
# Set-up for the SAP SOAP stand-in (ServiceStubs.exe sap), which serves HTTPS with Mono's
# HttpListener: makes a local test CA and a server certificate for 127.0.0.1 / localhost signed by
# it, hands the certificate and key to Mono's HttpListener for PORT (httpcfg writes
# ~/.config/.mono/httplistener/PORT.cer and PORT.pvk), and puts the CA into the system CA list and
# Mono's machine trust store (cert-sync), so the program's WCF client accepts the server as it is.
# Needs root (for the system CA list), openssl and mono-complete (httpcfg, cert-sync).
# usage: bash setup-tls.sh PORT [FOLDER]   (FOLDER keeps the CA and certificate files; default
#        $HOME/.config/servicestubs-tls; an existing CA there is reused)
set -euo pipefail
port=${1:?usage: setup-tls.sh PORT [FOLDER]}
dir=${2:-$HOME/.config/servicestubs-tls}
mkdir -p "$dir"
cd "$dir"

if [ ! -f ca.crt ] || [ ! -f ca.key ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 -subj "/CN=ServiceStubs Test CA" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout ca.key -out ca.crt 2>/dev/null
fi
openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout server.key -out server.csr 2>/dev/null
printf '%s\n' "subjectAltName=DNS:localhost,IP:127.0.0.1" "basicConstraints=CA:FALSE" \
  "keyUsage=critical,digitalSignature,keyEncipherment" "extendedKeyUsage=serverAuth" > server.ext
openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 825 -sha256 \
  -extfile server.ext -out server.crt 2>/dev/null
openssl x509 -in server.crt -outform DER -out server.cer
openssl rsa -in server.key -outform PVK -pvk-none -out server.pvk 2>/dev/null

# Mono's HttpListener takes the certificate for an https prefix on PORT from these two files.
httpcfg -del -port "$port" >/dev/null 2>&1 || true
httpcfg -add -port "$port" -cert server.cer -pvk server.pvk

# Trust: the system CA list, then Mono's machine store (/usr/share/.mono/new-certs) synced from it.
cp ca.crt /usr/local/share/ca-certificates/servicestubs-test-ca.crt
update-ca-certificates >/dev/null 2>&1
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
echo "HTTPS set up for port $port (CA: $dir/ca.crt)"
