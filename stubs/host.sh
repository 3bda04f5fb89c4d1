#!/usr/bin/env bash
# Stands in for the program's Windows host on this machine: builds the kernel32 stand-in and the
# projects, writes the registry, seeds the SQL Server stand-in, starts it with the web endpoint,
# FTP and S3 stand-ins, then runs every test (host.sh test) or the program under Xvfb
# (host.sh start ARGUMENTS...). What it makes goes under $GARDALIN_RUN (default
# /tmp/gardalin-run), made anew each time; the servers stop when it ends.
set -eu
mode=${1:?usage: host.sh test|start ARGUMENTS...}
shift
stubs=$(cd "$(dirname "$0")" && pwd)
top=$(dirname "$stubs")
run=${GARDALIN_RUN:-/tmp/gardalin-run}
SQL_PORT=18033 WEB_PORT=18085 FTP_PORT=18021 S3_PORT=18050

rm -rf "$run"
mkdir -p "$run"/lib "$run"/db "$run"/web "$run"/ftp/images "$run"/ftp/audio "$run"/logs "$run"/debug
gcc -shared -fPIC -O2 -o "$run/lib/libkernel32.so" "$stubs/kernel32/kernel32.c"
for project in src/App.vbproj stubs/SqlServer/SqlServer.vbproj stubs/WebEndpoint/WebEndpoint.vbproj; do
    dotnet build -nologo -v q "$top/$project" > "$run/logs/build.log" || { cat "$run/logs/build.log"; exit 1; }
done
sqlite3 "$run/db/News.db" < "$stubs/SqlServer/seed.sql"

# Registry (HKEY_LOCAL_MACHINE as Mono keeps it): the Demo profile's file locations, and the
# debug log folder.
key() {
    mkdir -p "$run/registry/LocalMachine/$1"
    printf '<values>%s</values>\n' "$2" > "$run/registry/LocalMachine/$1/values.xml"
}
key "software/psquared/myriad v3/profiles/demo/filelocations" \
    "<value name=\"Data\" type=\"string\">$stubs/data</value><value name=\"SQLServerConnection\" type=\"string\">Provider=SQLOLEDB;Data Source=127.0.0.1,$SQL_PORT;User ID=news;Password=news;DataTypeCompatibility=80</value>"
key "software/galdelio" "<value name=\"DebugPath\" type=\"string\">$run/debug</value>"

# A one-second tone to pass as /AUDIO.
python3 -c "
import wave, math, struct
w = wave.open('$run/tone.wav', 'wb'); w.setnchannels(1); w.setsampwidth(2); w.setframerate(44100)
w.writeframes(b''.join(struct.pack('<h', int(8000 * math.sin(i * 2 * math.pi * 440 / 44100))) for i in range(44100)))"

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
mono "$stubs/SqlServer/bin/Debug/net48/SqlServer.exe" $SQL_PORT "$run/db" > "$run/logs/sqlserver.log" 2>&1 &
pids+=($!)
# The password and bucket match HTTPPassword and AWSBucket in data/News/CMSPublish.ini.
mono "$stubs/WebEndpoint/bin/Debug/net48/WebEndpoint.exe" "http://127.0.0.1:$WEB_PORT/news/" cms-secret "$run/web" > "$run/logs/web.log" 2>&1 &
pids+=($!)
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p $FTP_PORT -w -d "$run/ftp" -u news -P news-ftp > "$run/logs/ftp.log" 2>&1 &
pids+=($!)
moto_server -H 127.0.0.1 -p $S3_PORT > "$run/logs/s3.log" 2>&1 &
pids+=($!)
for port in $SQL_PORT $WEB_PORT $FTP_PORT $S3_PORT; do
    for _ in $(seq 150); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
AWS_ACCESS_KEY_ID=testing AWS_SECRET_ACCESS_KEY=testing \
    aws --endpoint-url http://127.0.0.1:$S3_PORT --region eu-west-1 s3 mb s3://news-media > /dev/null

export MONO_REGISTRY_PATH="$run/registry" MONO_IOMAP=all GARDALIN_RUN="$run"
export LD_PRELOAD="$run/lib/libkernel32.so" LD_LIBRARY_PATH="$run/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export AWS_ENDPOINT_URL_S3=http://127.0.0.1:$S3_PORT
case $mode in
    test) xvfb-run -a -s "-screen 0 1024x768x24" dotnet test "$top/tests/Tests.vbproj" ;;
    start) xvfb-run -a -s "-screen 0 1024x768x24" mono "$top/src/bin/Debug/net48/MyriadNewsPostGardaLin.exe" "$@" ;;
    *) echo "usage: host.sh test|start ARGUMENTS..." >&2; exit 2 ;;
esac
