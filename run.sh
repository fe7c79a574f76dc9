#!/bin/bash
# bash run.sh: builds the site and serves it on http://127.0.0.1:8080 with the SafeNet server stand-ins.
# bash run.sh test: builds it, serves it in the background without the stand-ins (the tests start their own)
# and runs the tests.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/server/Server.vbproj -nologo -v q
[ -f src/App_Data/security.db ] || sqlite3 src/App_Data/security.db < src/App_Data/schema.sql
mkdir -p obj
export PATH="$PWD/stubs:$PATH" MONO_REGISTRY_PATH="$PWD/stubs/registry" MONO_IOMAP=all
trap 'kill $(jobs -p) 2>/dev/null' EXIT
if [ "$1" != test ]; then
    mono stubs/server/bin/Server.exe 8091 stubs/tokens.txt &
    mono stubs/server/bin/Server.exe 8092 stubs/tokens.txt &
fi
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > obj/fastcgi.log 2>&1 &
nginx -p "$PWD" -c nginx.conf &
page=http://127.0.0.1:8080/passwords/auth/safenet.aspx
for i in $(seq 120); do curl -fs -o /dev/null "$page" && break; sleep 1; done
if [ "$1" = test ]; then
    dotnet test tests -nologo
else
    echo "Serving $page?PasswordListID=1 (Ctrl+C stops it)"
    wait
fi
