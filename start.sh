#!/bin/bash
# Builds the site and the provider stand-ins of stubs/, then starts them in the background:
# the stand-ins, fastcgi-mono-server4 on 127.0.0.1:9000 and nginx on http://127.0.0.1:8080/.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/Stubs.vbproj -nologo -v q
run=/tmp/parking-site
mkdir -p $run
pkill -f 'Stubs.exe|fastcgi-mono-server' || true
[ -f $run/nginx.pid ] && nginx -c $run/nginx.conf -s stop 2>/dev/null || true
sleep 1
(cd stubs && setsid nohup mono bin/Stubs.exe > $run/stubs.log 2>&1 &)
setsid nohup fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:9000 > $run/fastcgi.log 2>&1 &
cat > $run/nginx.conf <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080;
    location / {
      root $PWD/src;
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
nginx -c $run/nginx.conf
for i in $(seq 60); do
  curl -sf -m 60 http://127.0.0.1:8080/TestWS.asmx -o /dev/null && echo "Site up on http://127.0.0.1:8080/TestWS.asmx" && exit 0
  sleep 2
done
echo "The site did not answer; see $run" >&2
exit 1
