#!/usr/bin/env bash
# Builds and starts the back end on http://127.0.0.1:8080 (nginx in front of Mono's FastCGI host)
# with its stand-ins: the web services and parking APIs of stubs/web on 127.0.0.1:8081 and, over
# HTTPS, 127.0.0.1:8443, and the SQL Server stand-in on 127.0.0.1:1433. Stays until stopped (Ctrl+C
# or a signal), then ends what it started.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
bash "$root/scripts/install.sh"
dotnet build "$root/Backend.sln" -nologo -v q
dotnet build "$root/stubs/sqlserver/SqlServerStub.csproj" -nologo -v q -o "$run/sqlserver"
mkdir -p "$run/tmp"

fastcgi() {
  cat <<CONF
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$1;
        }
CONF
}
cat > "$run/nginx.conf" <<CONF
daemon off;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 256; }
http {
    access_log off;
    client_body_temp_path $run/tmp/body;
    fastcgi_temp_path $run/tmp/fastcgi;
    proxy_temp_path $run/tmp/proxy;
    uwsgi_temp_path $run/tmp/uwsgi;
    scgi_temp_path $run/tmp/scgi;
    server {
        listen 127.0.0.1:8080;
        root $root/src/App;
$(fastcgi 9001)
    }
    server {
        listen 127.0.0.1:8081;
        root $root/stubs/web;
        rewrite ^/paybytext/parkings\$ /PayByText.ashx last;
        rewrite ^/paymentsource/\$ /PayZone.ashx last;
        rewrite ^/goparkit/(.*)\$ /GoParkit.ashx?op=\$1 last;
$(fastcgi 9002)
    }
    server {
        listen 127.0.0.1:8443 ssl;
        root $root/stubs/web;
        ssl_certificate /etc/backend-stubs/tls/server.crt;
        ssl_certificate_key /etc/backend-stubs/tls/server.key;
        rewrite ^/paymentsource/\$ /PayZone.ashx last;
$(fastcgi 9002)
    }
}
CONF

pids=()
stop() {
  trap - EXIT INT TERM
  for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done
  wait 2>/dev/null || true
}
trap stop EXIT
trap 'exit 0' INT TERM

dotnet "$run/sqlserver/SqlServerStub.dll" "$root/stubs/sqlserver/procedures.json" > "$run/sqlserver.log" 2>&1 & pids+=($!)
(cd "$root/stubs/web" && exec fastcgi-mono-server4 /applications=/:. /socket=tcp:127.0.0.1:9002) > "$run/stubs-web.log" 2>&1 & pids+=($!)
# The site's log file (logFileName) is relative to this folder.
(cd "$root/src/App" && exec fastcgi-mono-server4 /applications=/:. /socket=tcp:127.0.0.1:9001) > "$run/site.log" 2>&1 & pids+=($!)
nginx -c "$run/nginx.conf" & pids+=($!)
echo "Back end: http://127.0.0.1:8080/VehicleCheck.asmx (stand-ins on 8081, 8443 and 1433). Ctrl+C stops it."
wait
