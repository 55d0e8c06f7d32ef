#!/usr/bin/env bash
# Stand-in set-up (run as root; safe to run again): points the mail site's and the download
# site's host names at this machine, and makes and trusts a local certificate for the two
# https names. The certificate is made here, at run time, under stubs/certs (ignored by git).
set -euo pipefail
cd "$(dirname "$0")"

for sHost in www.google.com gmail.google.com downloads.example; do
    grep -q "^127.0.0.1 $sHost\$" /etc/hosts || echo "127.0.0.1 $sHost" >> /etc/hosts
done

mkdir -p certs
if [ ! -f certs/site.pfx ]; then
    # Each CA is named apart, as Mono finds a trusted CA by its name
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=gPopper stand-in CA $(date +%s%N)" \
        -keyout certs/ca.key -out certs/ca.crt 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -subj "/CN=www.google.com" \
        -keyout certs/site.key -out certs/site.csr 2>/dev/null
    printf 'subjectAltName=DNS:www.google.com,DNS:gmail.google.com\nextendedKeyUsage=serverAuth\n' > certs/site.ext
    openssl x509 -req -in certs/site.csr -CA certs/ca.crt -CAkey certs/ca.key -CAcreateserial \
        -days 3650 -extfile certs/site.ext -out certs/site.crt 2>/dev/null
    # Mono can't read openssl 3's default PKCS#12 encryption
    openssl pkcs12 -export -in certs/site.crt -inkey certs/site.key -passout pass:gpopper \
        -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -out certs/site.pfx
fi

if ! cmp -s certs/ca.crt /usr/local/share/ca-certificates/gpopper-stand-in.crt; then
    cp certs/ca.crt /usr/local/share/ca-certificates/gpopper-stand-in.crt
    update-ca-certificates >/dev/null 2>&1
fi
