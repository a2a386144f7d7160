#!/usr/bin/env bash
# Builds the web service and starts it under fastcgi-mono-server4 behind nginx on 127.0.0.1,
# against the stand-in repository server's sample in stubs/sample. PORT (default 8021) is nginx's.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8021}
app=$here/src
run=/tmp/afws21-$port
dotnet build "$app/AFWS21.vbproj" -c Release -v q -nologo
mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log $run/access.log;
  server {
    listen 127.0.0.1:$port;
    root $app;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((port + 1000));
    }
  }
}
CONF
[ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
[ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
sleep 1
LFSO80_DATA=${LFSO80_DATA:-$here/../stubs/sample} MONO_IOMAP=all nohup fastcgi-mono-server4 \
  /applications=/:"$app"/ /socket=tcp:127.0.0.1:$((port + 1000)) > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf"
echo "AFWS21 is served at http://127.0.0.1:$port/Service.asmx (method ProcessCorrespondence, parameter sXml)"
