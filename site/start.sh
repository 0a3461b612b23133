#!/bin/bash
# Builds the project and serves the site on 127.0.0.1:8080: fastcgi-mono-server4 on
# 127.0.0.1:9000 behind nginx. Stops with Ctrl-C (or a signal to its process group).
set -e
cd "$(dirname "$0")/.."
dotnet build src -v q -nologo
SITE=$PWD/site
RUN=${TMPDIR:-/tmp}/cylatia-site
mkdir -p "$RUN/temp"
# Backslash paths, and HTTPMailLib.DLL found beside the assembly rather than in ASP.NET's shadow copy.
export MONO_IOMAP=all LD_LIBRARY_PATH=$SITE/bin
fastcgi-mono-server4 /applications=/:$SITE/ /socket=tcp:127.0.0.1:9000 &
trap 'kill $! 2>/dev/null' EXIT
nginx -c "$SITE/nginx.conf" -p "$RUN/"
