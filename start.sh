#!/usr/bin/env bash
# Starts one web service on this machine: ./start.sh EvveLioWebService | EvveLioNowClientWebService
# It builds the projects, lays out the site under $RUN_DIR, starts the SQL Server stand-in (with
# a 01Demo ledger made from EvveLioWebService/sql/Ledger.sql and Demo.sql when there is none yet), then
# mono-fastcgi-server4 behind nginx on 127.0.0.1:$EVVELIO_PORT or $EVVELIONOW_PORT.
set -euo pipefail
cd "$(dirname "$0")"
source settings.env
export MONO_IOMAP=all SQLSTUB_PORT SQLSTUB_DATA="$PWD/$RUN_DIR/ledgers"

case "${1:-}" in
  EvveLioWebService) part=EvveLioWebService; port=$EVVELIO_PORT; fcgi=$((EVVELIO_PORT + 1000)) ;;
  EvveLioNowClientWebService) part=EvveLioNowClientWebService; port=$EVVELIONOW_PORT; fcgi=$((EVVELIONOW_PORT + 1000)) ;;
  *) echo "usage: $0 EvveLioWebService|EvveLioNowClientWebService" >&2; exit 2 ;;
esac
run="$PWD/$RUN_DIR"
site="$run/$1"
mkdir -p "$run" "$SQLSTUB_DATA" "$site/bin" "$site/Data"

dotnet build -v q -nologo EvveLioWebService/src/App.vbproj
dotnet build -v q -nologo stubs/SqlServer/SqlServerStandIn.csproj
stub="dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll"

# The stand-in, unless one already answers on its port.
if ! (exec 3<>"/dev/tcp/127.0.0.1/$SQLSTUB_PORT") 2>/dev/null; then
  [ -f "$SQLSTUB_DATA/01Demo.db" ] || $stub --create 01Demo EvveLioWebService/sql/Ledger.sql EvveLioWebService/sql/Demo.sql
  nohup $stub > "$run/sqlserver.log" 2>&1 &
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$SQLSTUB_PORT") 2>/dev/null && break; sleep 0.2; done
fi

# The site: the .asmx page, Web.config, the built assemblies and the ledgers' DSN files. A DSN
# already there is kept (the service rewrites its password on first use); SERVER is the setting.
cp $part/site/*.asmx $part/site/Web.config "$site/"
cp EvveLioWebService/src/bin/Debug/net48/*.dll "$site/bin/"
for dsn in $part/site/Data/*.dsn; do
  [ -f "$site/Data/$(basename "$dsn")" ] || sed "s/^SERVER=.*\r$/SERVER=127.0.0.1,$SQLSTUB_PORT\r/" "$dsn" > "$site/Data/$(basename "$dsn")"
done

# mono-fastcgi-server4 behind nginx, each replacing the one that an earlier start left.
[ -f "$run/$1.fcgi.pid" ] && kill "$(cat "$run/$1.fcgi.pid")" 2>/dev/null || true
[ -f "$run/$1.nginx.pid" ] && kill "$(cat "$run/$1.nginx.pid")" 2>/dev/null || true
sleep 0.5
nohup fastcgi-mono-server4 --applications="/:$site" --socket="tcp:127.0.0.1:$fcgi" --printlog > "$run/$1.log" 2>&1 &
echo $! > "$run/$1.fcgi.pid"
cat > "$run/$1.nginx.conf" <<EOF
daemon on;
pid $run/$1.nginx.pid;
error_log $run/$1.nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/tmp; fastcgi_temp_path $run/tmp; proxy_temp_path $run/tmp;
  uwsgi_temp_path $run/tmp; scgi_temp_path $run/tmp;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      fastcgi_pass 127.0.0.1:$fcgi;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF
mkdir -p "$run/tmp"
nginx -c "$run/$1.nginx.conf"
for _ in $(seq 100); do
  curl -sf -o /dev/null "http://127.0.0.1:$port/$1.asmx" && { echo "$1 on http://127.0.0.1:$port/$1.asmx"; exit 0; }
  sleep 0.5
done
echo "$1 did not answer; see $run/$1.log" >&2
exit 1
