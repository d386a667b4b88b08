#!/usr/bin/env bash
# Installs what is missing, builds, and starts PostgreSQL, the SQL Server stand-in and the site
# (Mono's FastCGI server behind nginx) on http://127.0.0.1:8080/.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
mkdir -p "$RUN"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

missing=""
command -v fastcgi-mono-server4 >/dev/null || missing="$missing mono-fastcgi-server4"
command -v nginx >/dev/null || missing="$missing nginx-light"
command -v pg_ctlcluster >/dev/null || missing="$missing postgresql"
if [ -n "$missing" ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi

dotnet build -nologo -v q "$ROOT/src/SyraBex.vbproj"
dotnet build -nologo -v q "$ROOT/stubs/ErrorLogService/ErrorLogService.vbproj"
dotnet build -nologo -v q "$ROOT/stubs/EmployeeDataService/EmployeeDataService.vbproj"
dotnet build -nologo -v q -c Release "$ROOT/stubs/SqlServer/SqlServer.vbproj"

wait_port() { for _ in $(seq 1 "${3:-120}"); do (echo > "/dev/tcp/$1/$2") 2>/dev/null && return 0; sleep 1; done; echo "no answer on $1:$2" >&2; return 1; }

# PostgreSQL, with the role the stand-in uses
PGVER=$(ls /usr/lib/postgresql | sort -n | tail -1)
[ -n "$(pg_lsclusters -h | awk '$2=="main"')" ] || pg_createcluster "$PGVER" main
if ! (echo > /dev/tcp/127.0.0.1/5432) 2>/dev/null; then
  pg_ctlcluster "$PGVER" main start && echo "$PGVER" > "$RUN/postgres.started"
fi
wait_port 127.0.0.1 5432
runuser -u postgres -- psql -qtAc "SELECT 1 FROM pg_roles WHERE rolname='syrabex'" | grep -q 1 ||
  runuser -u postgres -- psql -qc "CREATE ROLE syrabex LOGIN SUPERUSER PASSWORD 'syrabex'"

# SQL Server stand-in (creates the database from db/schema.sql on first start)
if ! (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  nohup dotnet "$ROOT/stubs/SqlServer/bin/Release/net10.0/SqlServer.dll" "${SQLSERVER_SETTINGS:-$ROOT/stubs/SqlServer/SqlServer.settings}" > "$RUN/sqlserver.log" 2>&1 &
  echo $! > "$RUN/sqlserver.pid"
fi
wait_port 127.0.0.1 1433

# The site: Mono's FastCGI server behind nginx; on port 8081 the stand-in web services
if ! (echo > /dev/tcp/127.0.0.1/8080) 2>/dev/null; then
  # Custom_Button_Bar.aspx.vb finds its XML through a Windows path: run in the web root so that it is found.
  (cd "$ROOT/src" && exec nohup fastcgi-mono-server4 /applications=/:"$ROOT/src/",127.0.0.1:8081:/eventswebservices:"$ROOT/stubs/ErrorLogService/",127.0.0.1:8081:/wsgetemployeedata:"$ROOT/stubs/EmployeeDataService/" /socket=tcp:127.0.0.1:9000 > "$RUN/fastcgi.log" 2>&1) &
  echo $! > "$RUN/fastcgi.pid"
  cat > "$RUN/fastcgi.conf" <<CONF
include /etc/nginx/fastcgi_params;
fastcgi_param PATH_INFO "";
fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
fastcgi_pass 127.0.0.1:9000;
CONF
  cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 256; }
http {
  include /etc/nginx/mime.types;
  access_log off;
  # Mono names no charset for its pages: say the UTF-8 that Web.config's globalization sends.
  charset utf-8;
  client_max_body_size 8m;
  client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi_temp;
  proxy_temp_path $RUN/proxy; uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:8080;
    root $ROOT/src;
    location ~* \.(css|js|gif|jpe?g|png|ico|htm|html)\$ { }
    location / { include $RUN/fastcgi.conf; }
  }
  server {
    listen 127.0.0.1:8081;
    root $ROOT/stubs;
    location / { include $RUN/fastcgi.conf; }
  }
}
CONF
  nohup nginx -c "$RUN/nginx.conf" > "$RUN/nginx.log" 2>&1 &
fi
wait_port 127.0.0.1 8080
for _ in $(seq 1 120); do
  code=$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/logon1.aspx || true)
  [ "$code" = 200 ] && break; sleep 1
done
echo "SyraBex is running at http://127.0.0.1:8080/"
