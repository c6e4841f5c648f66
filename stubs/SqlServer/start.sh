#!/usr/bin/env bash
# Starts the SQL Server stand-in in the background on 127.0.0.1 (port 1433, or a number given
# first) with the T-SQL files given, and waits until it listens. PostgreSQL is started if it is down.
set -e
here=$(cd "$(dirname "$0")" && pwd)
pg_lsclusters -h | grep -q online || pg_ctlcluster 15 main start
user=$(id -un)
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = '$user'\"" | grep -q 1 || su postgres -c "createuser -s $user"
built=$(dotnet build "$here/SqlServer.vbproj" -o "$here/bin/run" -v q -nologo 2>&1) || { echo "$built"; exit 1; }
[ -f "$here/bin/pid" ] && kill "$(cat "$here/bin/pid")" 2>/dev/null && sleep 1 || true
dotnet "$here/bin/run/SqlServer.dll" "$@" > "$here/bin/log" 2>&1 &
echo $! > "$here/bin/pid"
for i in $(seq 60); do
    grep -q listening "$here/bin/log" && exit 0
    kill -0 "$(cat "$here/bin/pid")" 2>/dev/null || break
    sleep 1
done
cat "$here/bin/log"
exit 1
