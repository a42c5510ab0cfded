#!/bin/sh
# Stand-in for the installer of the service client: lays down its application folder (by
# default /usr/share/YsaService, the common application data folder under Mono), with the info
# folder, the YSAS-D stand-in and its version file.
set -e
app="${1:-/usr/share/YsaService}"
here="$(cd "$(dirname "$0")" && pwd)"
mkdir -p "$app/info"
cp "$here/ysasd.sh" "$app/YSASS-D"
chmod +x "$app/YSASS-D"
printf '# YSAS-D version\nYSASS-D,%s\n' "${YSASD_VERSION:-2.1.0}" > "$app/version.csv"
