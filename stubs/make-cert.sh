#!/bin/sh
# Makes the stand-ins' TLS certificate (self-signed, for www.vendor.example and localhost),
# lets Debian and Mono trust it and maps www.vendor.example to this machine. Run as root.
# One certificate serves every checkout on this machine (kept in $s, copied to stubs/cert):
# certificates with the same subject would hide each other in Mono's store.
set -e
s=/usr/local/share/galrilia-standin
d=$(dirname "$0")/cert
if [ ! -f "$s/standin.pfx" ]; then
  mkdir -p -m 700 "$s"
  openssl req -x509 -newkey rsa:2048 -nodes -days 825 -subj "/O=vendor.example stand-in/CN=www.vendor.example" \
    -addext "subjectAltName=DNS:www.vendor.example,DNS:localhost" -addext "basicConstraints=critical,CA:TRUE" \
    -keyout "$s/standin.key" -out "$s/standin.crt" 2>/dev/null
  # Mono reads only the older PKCS#12 ciphers.
  openssl pkcs12 -export -in "$s/standin.crt" -inkey "$s/standin.key" -out "$s/standin.pfx" -passout pass:standin \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi
mkdir -p "$d"
cp "$s/standin.crt" "$s/standin.pfx" "$d/"
cp "$s/standin.crt" /usr/local/share/ca-certificates/galrilia-standin.crt
update-ca-certificates >/dev/null 2>&1
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
grep -q "www.vendor.example" /etc/hosts || getent ahostsv4 localhost | awk 'NR==1 {print $1 " www.vendor.example"}' >> /etc/hosts
