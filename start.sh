#!/usr/bin/env bash
# Builds the site and serves it at http://127.0.0.1:8080/WebForm1.aspx: Mono's ASP.NET in
# fastcgi-mono-server4 on 127.0.0.1:9000, behind nginx on 127.0.0.1:8080. Ending this script's
# process group stops both servers.
set -e
cd "$(dirname "$0")"
dotnet build src/welrelin.vbproj
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
exec nginx -p "$PWD/" -c nginx.conf -g 'daemon off;'
