#!/usr/bin/env bash
# Builds the site and starts it on http://localhost:8080/: the SQL Server stand-in with the schema and
# sample data, fastcgi-mono-server4 for src/ and nginx in front. Stops all of them when it is stopped.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/obsaTro.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -o stubs/SqlServer/bin
mkdir -p run
trap 'exit 1' INT TERM
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT

# Waits until something listens on 127.0.0.1 at port $1.
listening() {
    for _ in $(seq 240); do
        (exec 3<>/dev/tcp/127.0.0.1/"$1") 2>/dev/null && return
        sleep 0.5
    done
    echo "nothing listens on port $1" >&2
    exit 1
}

dotnet stubs/SqlServer/bin/SqlServer.dll src/App_Data/obsaTro.sql stubs/SqlServer/sample.sql &
listening 1433
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
listening 9000
nginx -p "$PWD/" -c nginx.conf &
listening 8080
echo "obsaTro runs on http://localhost:8080/"
wait
