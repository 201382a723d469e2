#!/usr/bin/env bash
# Starts or stops the site: the SQL Server stand-in (databases in $DATA, .data/run by default), the
# bravania18 database installed by the installer custom action when it is not there yet, and the web
# site in fastcgi-mono-server4 behind nginx on http://127.0.0.1:$PORT (8080 by default).
#   bash run.sh start | stop | restart-site
set -uo pipefail
cd "$(dirname "$0")"
root=$PWD
data=$(mkdir -p "${DATA:-.data/run}" && cd "${DATA:-.data/run}" && pwd)
port=${PORT:-8080}
export MONO_IOMAP=all NTLM_USER_FILE="$root/stubs/ntlm_user_file"
sql="dotnet $root/stubs/sqlserver/bin/Debug/net10.0/sqlserver.dll"

wait_port() { for i in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.2; done; return 1; }

stop_pid() {
  [ -f "$1" ] || return 0
  local pid; pid=$(cat "$1"); rm -f "$1"
  kill "$pid" 2>/dev/null
  for i in $(seq 50); do kill -0 "$pid" 2>/dev/null || return 0; sleep 0.2; done
  kill -9 "$pid" 2>/dev/null
}

stop_site() { stop_pid "$data/nginx.pid"; stop_pid "$data/fastcgi.pid"; }

start_site() {
  mkdir -p /tmp/bravania/exam_paper "$data/nginx"
  if (exec 3<>/dev/tcp/127.0.0.1/9000) 2>/dev/null || (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; then
    echo "a site is already running on 127.0.0.1:9000 or :$port; stop it first" >&2; return 1
  fi
  cd "$root/005_bravaniaWeb/src"
  setsid fastcgi-mono-server4 /applications=/:. /socket=tcp:127.0.0.1:9000 > "$data/fastcgi.log" 2>&1 &
  echo $! > "$data/fastcgi.pid"
  cd "$root"
  cat > "$data/nginx.conf" <<CONF
daemon on;
pid $data/nginx.pid;
error_log $data/nginx/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $data/nginx;
  fastcgi_temp_path $data/nginx;
  include /etc/nginx/mime.types;
  server {
    listen 127.0.0.1:$port;
    root $root/005_bravaniaWeb/src;
    index Default.aspx;
    location ~ \.(gif|jpg|png|htm|html|xsl|css|js|swf|mp3|wav|mid|avi|wmv|xml)$ { }
    location / {
      # The pages are written in GB2312 (web.config); ASP.NET on IIS names it in Content-Type, Mono does not.
      charset gb2312;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
  nginx -c "$data/nginx.conf" -p "$data" || return 1
  wait_port 9000 && wait_port "$port"
}

case "${1:-start}" in
  start)
    if [ ! -f "$data/sqlserver.pid" ]; then
      if (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then echo "another server holds 127.0.0.1:1433; stop it first" >&2; exit 1; fi
      setsid $sql "$data" > "$data/sqlserver.log" 2>&1 & echo $! > "$data/sqlserver.pid"
      wait_port 1433 || { cat "$data/sqlserver.log"; exit 1; }
    fi
    if [ ! -f "$data/c/sql/bravania18_data.mdf" ]; then
      $sql "$data" --script 'c:\sql\bravania18_data.mdf' 002_DBCustomAction/src/bravania18.sql || exit 1
      mono /usr/lib/mono/4.5/installutil.exe 002_DBCustomAction/src/bin/Debug/net48/DBCustomAction.dll > "$data/install.log" || exit 1
    fi
    start_site || exit 1
    echo "site: http://127.0.0.1:$port/Default.aspx" ;;
  restart-site)
    stop_site; start_site ;;
  stop)
    stop_site
    stop_pid "$data/sqlserver.pid" ;;
esac
