#!/usr/bin/env bash
# bash run.sh start: installs what this Debian machine lacks, builds, and serves the site on http://127.0.0.1:8080/ until Ctrl-C.
# bash run.sh test: the same, then runs the tests in tests/ against it and stops what it started.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
work="$root/run"
packages="mono-devel mono-fastcgi-server4 libmono-microsoft-web-infrastructure1.0-cil nginx-light python3-aiosmtpd curl"
if ! dpkg -s $packages >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $packages
fi
dotnet build "$root/src/mvcLocation.vbproj"
dotnet build "$root/stubs/SqlServer/SqlServer.vbproj" -o "$root/stubs/SqlServer/bin"

mkdir -p "$work/tmp"
cd "$work"
# the tests start from an empty database
[ "${1:-start}" = test ] && rm -f garrivia.db
export TMPDIR="$work/tmp" RUN_DIR="$work"
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$work/mail" & pids+=($!)
dotnet "$root/stubs/SqlServer/bin/SqlServer.dll" "$root/src/App_Data/garrivia.sql" & pids+=($!)
PATH="$root/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$root/src/" /socket=tcp:127.0.0.1:9000 & pids+=($!)
nginx -c "$root/nginx.conf" -p "$work/" & pids+=($!)
# Mono compiles Global.asax on the first request
for i in $(seq 120); do
    curl -sf http://127.0.0.1:8080/Tracker/ping >/dev/null && break
    sleep 1
done

if [ "${1:-start}" = test ]; then
    dotnet test "$root/tests"
else
    echo "Serving http://127.0.0.1:8080/ (working folder $work); Ctrl-C stops."
    wait
fi
