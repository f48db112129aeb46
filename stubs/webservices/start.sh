#!/usr/bin/env bash
# Sets up the stand-in web services (Server.vb) and starts them in the background on
# 127.0.0.1:${STUB_PORT:-18080}: makes a test CA and a certificate for api.themoviedb.org with
# openssl (the CA named anew each time, so that Mono's store takes it) and has Mono trust the CA
# (cert-sync --user); unless the port answers already, it builds and starts the server and waits
# for it. The program reaches it through http_proxy=http://127.0.0.1:<port>.
# The log of every request served is state/server.log.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${STUB_PORT:-18080}
state=$here/state
mkdir -p "$state"
exe=$here/bin/Debug/WebServices.exe
cd "$state"
if [ ! -f server.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=nfo4MPv2 test CA $(date +%s%N)" \
    -addext basicConstraints=critical,CA:TRUE -addext keyUsage=critical,keyCertSign,cRLSign \
    -keyout ca.key -out ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=api.themoviedb.org" -keyout server.key -out server.csr 2>/dev/null
  printf 'subjectAltName=DNS:api.themoviedb.org\nbasicConstraints=CA:FALSE\nextendedKeyUsage=serverAuth\n' > server.ext
  openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -extfile server.ext -out server.crt 2>/dev/null
  # Mono reads only the older PKCS#12 algorithms.
  openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: \
    -inkey server.key -in server.crt -out server.pfx
fi
cert-sync --quiet --user ca.crt >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; then
  dotnet build "$here/WebServices.vbproj" -nologo -v q >&2
  nohup mono "$exe" "$port" "$here/catalogue.xml" "$state/server.pfx" >> "$state/server.log" 2>&1 &
  for i in $(seq 1 100); do
    (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break
    sleep 0.2
  done
fi
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null || { echo "the stand-in did not start: $state/server.log" >&2; exit 1; }
echo "stand-in web services on 127.0.0.1:$port (http_proxy=http://127.0.0.1:$port), log: $state/server.log"
