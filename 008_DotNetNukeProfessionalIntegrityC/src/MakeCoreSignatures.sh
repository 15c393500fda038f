#!/bin/bash
# Writes the site's file integrity database (DotNetNuke.signatures at the site root): the SHA-256 hash of each core file of
# the platform stand-in, signed with a key and self-signed certificate made here for this build (kept in KEY_DIR, not in the site).
# Usage: MakeCoreSignatures.sh SITE_DIR PLATFORM_DIR KEY_DIR
set -e
site=${1%/}; platform=${2%/}; keydir=${3%/}
mkdir -p "$keydir"
if [ ! -f "$keydir/signer.key" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 -keyout "$keydir/signer.key" -out "$keydir/signer.pem" \
    -subj "/O=Site Build Signer/L=Build Host/ST=Local/C=US" 2>/dev/null
fi
# Core files: the platform stand-in's assemblies and the host files it lays out from its Site folder (web.config is written at start).
files=$( (echo bin/DotNetNuke.dll; echo bin/Microsoft.ApplicationBlocks.Data.dll;
          cd "$platform/Site" && find . -type f ! -name web.config | sed 's|^\./||') |
        while read -r f; do [ -f "$site/$f" ] && echo "$f"; done | sort -u)
oid=2.16.840.1.101.3.4.2.1
lines=""
entries=""
for f in $files; do
  h=$(openssl dgst -sha256 -binary "$site/$f" | base64 -w0)
  lines+="$oid $h $f"$'\n'
  entries+="    <file path=\"$f\" algorithm=\"$oid\" hash=\"$h\"/>"$'\n'
done
sig=$(printf '%s' "$lines" | openssl dgst -sha256 -sign "$keydir/signer.key" -binary | base64 -w0)
cert=$(openssl x509 -in "$keydir/signer.pem" -outform DER | base64 -w0)
{
  echo '<?xml version="1.0" encoding="utf-8"?>'
  echo '<fileIntegrityDatabase>'
  echo '  <files>'
  printf '%s' "$entries"
  echo '  </files>'
  echo "  <certificate>$cert</certificate>"
  echo "  <signature>$sig</signature>"
  echo '</fileIntegrityDatabase>'
} > "$site/DotNetNuke.signatures"
