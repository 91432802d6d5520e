#!/bin/sh
# Makes the stand-ins' TLS certificate (self-signed, for www.vendor.example and localhost),
# lets Debian and Mono trust it and maps www.vendor.example to this machine. Run as root.
set -e
d=$(dirname "$0")/cert
mkdir -p "$d"
if [ ! -f "$d/standin.pfx" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 825 -subj "/O=vendor.example stand-in/CN=www.vendor.example" \
    -addext "subjectAltName=DNS:www.vendor.example,DNS:localhost" -addext "basicConstraints=critical,CA:TRUE" \
    -keyout "$d/standin.key" -out "$d/standin.crt" 2>/dev/null
  # Mono reads only the older PKCS#12 ciphers.
  openssl pkcs12 -export -in "$d/standin.crt" -inkey "$d/standin.key" -out "$d/standin.pfx" -passout pass:standin \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi
cp "$d/standin.crt" /usr/local/share/ca-certificates/galrilia-standin.crt
update-ca-certificates >/dev/null
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
grep -q "www.vendor.example" /etc/hosts || getent ahostsv4 localhost | awk 'NR==1 {print $1 " www.vendor.example"}' >> /etc/hosts
