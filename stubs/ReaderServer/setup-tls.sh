#!/bin/bash
# Stand-in for the access-control server, for local testing only.
# Sets up TLS for the stand-in: makes (if missing) a local test CA and a server certificate in cert/ (not tracked
# by git), makes this machine (and so Mono) trust that CA, and maps updates.example to 127.0.0.1. Needs root.
# start.sh and .ci/run call it; running it again changes nothing.
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
CERT="$HERE/cert"
PFX_PASS="readerserver-local"   # protects only the local test pfx in cert/
CA_NAME="readerserver-local-test-ca"

# (1) A local CA and a server certificate for 127.0.0.1, localhost and updates.example. Each CA gets a name of its
# own: Mono's store keeps one certificate per name, so a CA made in another checkout must not replace this one.
mkdir -p "$CERT"
if [ ! -f "$CERT/ca.crt" ]; then
    echo "Making a local test CA in $CERT"
    rm -f "$CERT/server.pfx"
    openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 -keyout "$CERT/ca.key" -out "$CERT/ca.crt" \
        -subj "/CN=ReaderServer Local Test CA $(date +%Y%m%d%H%M%S)-$RANDOM" \
        -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" 2>/dev/null
fi
if [ ! -f "$CERT/server.pfx" ]; then
    echo "Making a server certificate in $CERT"
    openssl req -newkey rsa:2048 -nodes -sha256 -keyout "$CERT/server.key" -out "$CERT/server.csr" -subj "/CN=127.0.0.1" 2>/dev/null
    # DNS:127.0.0.1 beside IP:127.0.0.1, because Mono's BTLS checks https://127.0.0.1 against DNS names only.
    cat > "$CERT/server.ext" <<EOF
basicConstraints=CA:FALSE
keyUsage=critical,digitalSignature,keyEncipherment
extendedKeyUsage=serverAuth
subjectAltName=IP:127.0.0.1,DNS:127.0.0.1,DNS:localhost,DNS:updates.example
EOF
    openssl x509 -req -sha256 -days 825 -in "$CERT/server.csr" -CA "$CERT/ca.crt" -CAkey "$CERT/ca.key" \
        -CAcreateserial -out "$CERT/server.crt" -extfile "$CERT/server.ext" 2>/dev/null
    # 3DES/SHA1 protection: Mono cannot open the AES-protected pfx files that OpenSSL 3 makes by default.
    openssl pkcs12 -export -out "$CERT/server.pfx" -inkey "$CERT/server.key" -in "$CERT/server.crt" -certfile "$CERT/ca.crt" \
        -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout "pass:$PFX_PASS"
fi

# (2) Trust the CA: the system store, and Mono's store through the ca-certificates-mono hook (cert-sync).
if ! cmp -s "$CERT/ca.crt" "/usr/local/share/ca-certificates/$CA_NAME.crt"; then
    echo "Trusting the local test CA"
    cp "$CERT/ca.crt" "/usr/local/share/ca-certificates/$CA_NAME.crt"
    update-ca-certificates
fi

# (3) updates.example (the program's update URL) goes to this machine.
if ! grep -Eq '^127\.0\.0\.1[[:space:]]+(.*[[:space:]])?updates\.example([[:space:]]|$)' /etc/hosts; then
    echo "127.0.0.1 updates.example" >> /etc/hosts
fi

