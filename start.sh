#!/usr/bin/env bash
# Builds the site and starts the whole application on loopback: the SQL Server stand-in,
# mod-mono-server4 and Apache with the project's own config. `bash start.sh stop` stops it.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN="$ROOT/run"
SITE="$ROOT/site"
PORT="${PORT:-8090}"
DB_PORT=14330

stop() {
    [ -f "$RUN/apache.conf" ] && apache2 -f "$RUN/apache.conf" -k stop > /dev/null 2>&1 || true
    for p in "$RUN"/*.pid; do
        [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true
    done
    sleep 1
    rm -f "$RUN"/*.pid "$RUN/mono.sock"
}
wait_for() {
    for _ in $(seq 1 60); do
        if eval "$1"; then return 0; fi
        sleep 1
    done
    echo "start: $2 did not come up; see $RUN" >&2
    exit 1
}

mkdir -p "$RUN"
stop
[ "${1:-}" = "stop" ] && exit 0

dotnet build "$ROOT/Security.Graph/App.vbproj" -nologo -v q
dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q
cp "$ROOT"/Security/*.aspx "$ROOT"/Security.Graph/*.aspx "$ROOT/Security/Web.config" "$SITE/"
mkdir -p "$SITE/App_Data/Logs" "$RUN/eventlog"
rm -rf "$RUN/registry" && cp -r "$ROOT/Security/App_Data/registry" "$RUN/registry"

# The SQL Server stand-in keeps WGRData in a SQLite file, made from the schema script when missing.
mono "$ROOT/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe" $DB_PORT "$RUN/WGRData.db" \
    "$ROOT/Security/App_Data/WGRData.sql" > "$RUN/sqlserver.log" 2>&1 &
echo $! > "$RUN/sqlserver.pid"
wait_for "grep -q listening '$RUN/sqlserver.log'" "the SQL Server stand-in"

MONO_REGISTRY_PATH="$RUN/registry" MONO_EVENTLOG_TYPE="local:$RUN/eventlog" \
    mod-mono-server4 --filename "$RUN/mono.sock" --applications "/:$SITE" --nonstop \
    > "$RUN/mod-mono-server.log" 2>&1 &
echo $! > "$RUN/mod-mono-server.pid"
wait_for "[ -S '$RUN/mono.sock' ]" "mod-mono-server4"
chmod 666 "$RUN/mono.sock"

cat > "$RUN/apache.conf" <<EOF
ServerRoot /etc/apache2
ServerName 127.0.0.1
PidFile $RUN/apache.pid
ErrorLog $RUN/apache-error.log
LoadModule mpm_prefork_module /usr/lib/apache2/modules/mod_mpm_prefork.so
LoadModule authz_core_module /usr/lib/apache2/modules/mod_authz_core.so
LoadModule mono_module /usr/lib/apache2/modules/mod_mono.so
User www-data
Group www-data
Listen 127.0.0.1:$PORT
MonoUnixSocket security $RUN/mono.sock
MonoRunXSP security False
<Location />
    MonoSetServerAlias security
    SetHandler mono
    Require all granted
</Location>
EOF
apache2 -f "$RUN/apache.conf" -k start
wait_for "curl -s -o /dev/null -m 60 http://127.0.0.1:$PORT/Default_WGR.aspx" "Apache"
echo "Security is running at http://127.0.0.1:$PORT/Default_WGR.aspx"
