#!/usr/bin/env bash
# Prepares this machine for the stand-in agency servers (stubs/AEATStub): a test CA, the server
# certificate for the agency's host names, client certificates, and the host names pointed at
# this machine. Everything generated goes under DIR (default stubs/.work) and is made anew:
#   DIR/server-home  HOME for AEATStub (HttpListener's 443.cer / 443.pvk)
#   DIR/client-home  HOME for AEATCom (the CA trusted, the client certificates in CurrentUser\My)
#   DIR/certs        the CA, the certificates, and <NIF>.serial with each client certificate's serial
# Needs root for /etc/hosts.
set -euo pipefail
DIR=$(realpath -m "${1:-$(dirname "$0")/.work}")
HOSTS="prewww1.aeat.es prewww2.aeat.es www1.agenciatributaria.gob.es www2.agenciatributaria.gob.es www4.agenciatributaria.gob.es www9.agenciatributaria.gob.es"

rm -rf "$DIR"
mkdir -p "$DIR/certs" "$DIR/server-home/.config/.mono/httplistener" "$DIR/client-home"
cd "$DIR/certs"
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -keyout ca.key -out ca.pem -subj "/C=ES/O=AEATStub/CN=AEATStub CA" 2>/dev/null

# $1 name, $2 subject, $3 extensions: a key and a certificate signed by the CA. Mono loses a
# private key whose exponent or CRT values are shorter than full length (a leading zero byte),
# so the key is drawn again until none of them is.
firmar() {
  until openssl genrsa -out "$1.key" 2048 2>/dev/null &&
        openssl rsa -in "$1.key" -traditional 2>/dev/null | openssl asn1parse | grep INTEGER |
        sed -E 's/.*l= *([0-9]+).*/\1/' | tr '\n' ' ' | grep -qE '^1 257 3 256( 12[89]){5} $'; do :; done
  openssl req -new -key "$1.key" -out "$1.csr" -subj "$2"
  printf '%s\n' "$3" > "$1.ext"
  openssl x509 -req -in "$1.csr" -CA ca.pem -CAkey ca.key -CAcreateserial -days 3650 -extfile "$1.ext" -out "$1.pem" 2>/dev/null
  openssl x509 -in "$1.pem" -outform DER -out "$1.cer"
}

firmar server "/C=ES/CN=www1.agenciatributaria.gob.es" \
  "subjectAltName=$(printf 'DNS:%s,' $HOSTS | sed 's/,$//')
extendedKeyUsage=serverAuth"
cp server.cer "$DIR/server-home/.config/.mono/httplistener/443.cer"
openssl rsa -in server.key -outform PVK -pvk-none -out "$DIR/server-home/.config/.mono/httplistener/443.pvk" 2>/dev/null

HOME="$DIR/client-home" cert-sync --user ca.pem >/dev/null
# The adviser (a company whose name holds a comma), and a second taxpayer (a person, no O=):
# each NIF matches exactly one certificate.
for titular in "12345678Z|/C=ES/O=Asesoria Ejemplo\, SL/CN=12345678Z GARCIA LOPEZ JUAN" \
               "87654321X|/C=ES/CN=87654321X MARTINEZ RUIZ ANA"; do
  nif=${titular%%|*}
  firmar "$nif" "${titular#*|}" "extendedKeyUsage=clientAuth"
  HOME="$DIR/client-home" certmgr -add -c My "$nif.cer" >/dev/null
  # Mono's HttpListener asks for a client certificate, so the store needs the private key too;
  # certmgr reads only the older PKCS#12 ciphers.
  openssl pkcs12 -export -in "$nif.pem" -inkey "$nif.key" -out "$nif.pfx" -passout pass:aeatstub \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
  HOME="$DIR/client-home" certmgr -importKey -c -p aeatstub My "$nif.pfx" >/dev/null
  openssl x509 -in "$nif.pem" -noout -serial | cut -d= -f2 > "$nif.serial"
done

for h in $HOSTS; do
  grep -qE "^127\.0\.0\.1[[:space:]]+$h\$" /etc/hosts || echo "127.0.0.1 $h" >> /etc/hosts
done
echo "stand-in ready in $DIR"
