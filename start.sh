#!/usr/bin/env bash
# Builds and starts the back end on this machine: the external-services stand-in on
# 127.0.0.1:18080, fastcgi-mono-server4 on 127.0.0.1:9090 and nginx on 127.0.0.1:8090.
# `./start.sh stop` stops what an earlier start left running.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=$ROOT/run
APP=$ROOT/GalteLio/src

stop() {
  for f in "$RUN"/*.pid; do
    [ -f "$f" ] || continue
    kill "$(cat "$f")" 2>/dev/null || true
    rm -f "$f"
  done
}
if [ "${1:-}" = "stop" ]; then stop; exit 0; fi

# Debian packages: Mono, MVC 3, SQLite, the FastCGI host and nginx.
if ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null || [ ! -f /usr/lib/mono/4.5/Mono.Data.Sqlite.dll ] || [ ! -f /usr/lib/mono/4.5/System.Web.Mvc.dll ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mono-devel \
    libmono-system-web-mvc3.0-cil libmono-microsoft-web-infrastructure1.0-cil \
    libmono-sqlite4.0-cil libsqlite3-0 mono-fastcgi-server4 nginx-light
fi

dotnet build "$APP/GalteLio.vbproj" -nologo -v q
dotnet build "$ROOT/stubs/ExternalServices/ExternalServices.vbproj" -nologo -v q

# The SQL Server stand-in's database: made from each part's schema when it is missing, and
# given any table a newer schema adds (the schemas only create what does not exist).
mkdir -p "$APP/App_Data" "$RUN/external"
python3 - "$APP/App_Data/galtelio.db" "$ROOT"/*/db/schema.sql <<'PY'
import sqlite3, sys
db = sqlite3.connect(sys.argv[1])
for schema in sys.argv[2:]:
    db.executescript(open(schema).read())
db.commit()
PY

stop
mono "$ROOT/stubs/ExternalServices/bin/Debug/net48/ExternalServices.exe" 18080 "$RUN/external" > "$RUN/external.log" 2>&1 &
echo $! > "$RUN/external.pid"
fastcgi-mono-server4 --applications=/:"$APP" --socket=tcp:127.0.0.1:9090 > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -p "$ROOT/" -c host/nginx.conf > "$RUN/nginx.log" 2>&1 &
echo $! > "$RUN/nginx-master.pid"

for i in $(seq 1 150); do
  case "$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8090/)" in 000|502) sleep 0.2 ;; *) break ;; esac
done
echo "GalteLio is serving at http://127.0.0.1:8090/"
