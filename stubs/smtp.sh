#!/usr/bin/env bash
# SMTP stand-in for tests and tries: Debian's aiosmtpd on localhost with STARTTLS, which takes every mail
# into a Maildir. Usage: bash stubs/smtp.sh PORT FOLDER
# It writes FOLDER/cert.pem (self-signed for localhost: start the program with SSL_CERT_FILE=FOLDER/cert.pem
# so that it trusts it) and FOLDER/key.pem, and keeps each mail it takes as a file in FOLDER/Maildir/new.
set -e
mkdir -p "$2"
openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=localhost -addext subjectAltName=DNS:localhost \
  -keyout "$2/key.pem" -out "$2/cert.pem" 2>/dev/null
exec /usr/bin/python3 -m aiosmtpd -n -l "localhost:$1" --tlscert "$2/cert.pem" --tlskey "$2/key.pem" \
  -c aiosmtpd.handlers.Mailbox "$2/Maildir"
