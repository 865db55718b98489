#!/usr/bin/env bash
# Makes a self-signed certificate for localhost, for the stand-in's TLS mode, and has Mono trust it.
# Writes localhost.pem, localhost.key and localhost.pfx (password "zeus") beside this script.
set -e
cd "$(dirname "$0")"
if [ ! -f localhost.pfx ]; then
  # cert-sync keeps only the certificates of the list it is given, and Mono files each by its
  # subject's hash: were the subject always the same, replacing an older certificate would drop
  # the new one's file with it. A unique OU gives each certificate a file of its own.
  openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=localhost/OU=$(date +%s%N)" \
    -addext subjectAltName=DNS:localhost -keyout localhost.key -out localhost.pem 2>/dev/null
  # Mono can't read OpenSSL 3's default PFX encryption.
  openssl pkcs12 -export -in localhost.pem -inkey localhost.key -out localhost.pfx -passout pass:zeus \
    -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
fi
cert-sync --quiet --user localhost.pem
