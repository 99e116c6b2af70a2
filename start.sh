#!/usr/bin/env bash
# Starts B100Agent under Mono with what Windows and its installer would give it: log\ and bin\ in
# the program's folder (bin\rsync.exe being Debian's rsync; vscsc.exe and dosdev.exe from stubs/),
# cmd on PATH, the computername variable, /cygdrive/C and /cygdrive/c reaching /, event-log
# entries as files in the folder's eventlog/, and the backup server's stand-in on 127.0.0.1.
# Arguments go to the program: "./start.sh -JOB" runs the job JOB unattended.
# B100AGENT_DIR: the program's folder (default, the build's output); B100SERVER_DATA: the data
# folder of the server's stand-in, when this script starts it.
set -e
root=$(cd "$(dirname "$0")" && pwd)
build=$root/src/bin/Debug/net48
app=${B100AGENT_DIR:-$build}
mkdir -p "$app/log" "$app/bin" /cygdrive
[ "$app" -ef "$build" ] || find "$build" -maxdepth 1 -type f -exec cp {} "$app" \;
ln -sfn "$(command -v rsync)" "$app/bin/rsync.exe"
ln -sfn "$(command -v rsync)" "$app/bin\\rsync.exe"
cp "$root/stubs/vscsc.exe" "$root/stubs/dosdev.exe" "$app/bin/"
for drive in C c; do [ -e /cygdrive/$drive ] || ln -s / /cygdrive/$drive; done
export PATH=$root/stubs:$PATH MONO_IOMAP=all computername=${computername:-$(hostname)}
export MONO_EVENTLOG_TYPE=${MONO_EVENTLOG_TYPE:-local:$app/eventlog}
if ! (exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null; then
    data=${B100SERVER_DATA:-$root/stubs/server/data}
    mkdir -p "$data"
    setsid mono "$root/stubs/server/bin/Debug/net48/B100Server.exe" "$data" >>"$data/server.log" 2>&1 &
    for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null && break; sleep 0.2; done
fi
umask 077
cd "$app"
exec mono "$app/B100Agent.exe" "$@"
