#!/bin/bash
# Sets up the stand-in for the vendor's web server on this machine (run as root; safe to run again):
# hosts entries that point the two server names at this machine, a certificate for them that Mono trusts,
# and the UpdateServer build.
# Needs: mono-complete (with ca-certificates-mono), openssl, ca-certificates, the .NET SDK.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
names="galrinor.example galrinor-uk.example"

# The machine setting: both names resolve to the loopback address.
for name in $names; do
    grep -qE "^[^#]*[[:space:]]${name//./\\.}([[:space:]]|\$)" /etc/hosts || echo "127.0.0.1 $name" >> /etc/hosts
done

# A certificate authority made here and a server certificate for both names, signed by it.
cert="$here/cert"
if [ ! -f "$cert/server.pfx" ]; then
    mkdir -p "$cert"
    # A new name each time: Mono's store files certificates by subject, so a new authority with an old name is dropped.
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=UpdateServer stand-in CA $(date +%s)" \
        -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
        -keyout "$cert/ca.key" -out "$cert/ca.crt"
    openssl req -newkey rsa:2048 -nodes -subj "/CN=${names%% *}" -keyout "$cert/server.key" -out "$cert/server.csr"
    {
        echo "subjectAltName=$(printf 'DNS:%s,' $names | sed 's/,$//')"
        echo "basicConstraints=critical,CA:FALSE"
        echo "keyUsage=critical,digitalSignature,keyEncipherment"
        echo "extendedKeyUsage=serverAuth"
    } > "$cert/server.ext"
    openssl x509 -req -days 825 -sha256 -in "$cert/server.csr" -CA "$cert/ca.crt" -CAkey "$cert/ca.key" \
        -CAcreateserial -extfile "$cert/server.ext" -out "$cert/server.crt"
    # Mono reads PKCS#12 files with the older (SHA1/3DES) algorithms only.
    openssl pkcs12 -export -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 \
        -inkey "$cert/server.key" -in "$cert/server.crt" -out "$cert/server.pfx"
fi

# Trust the authority: added to the system bundle, whose hook from ca-certificates-mono (cert-sync)
# copies the bundle into Mono's trust stores.
cp "$cert/ca.crt" /usr/local/share/ca-certificates/updateserver-standin-ca.crt
update-ca-certificates

dotnet build "$here/UpdateServer.vbproj"
dotnet build "$here/Installer/Installer.vbproj"
