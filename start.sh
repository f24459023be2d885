#!/bin/bash
# Builds the site and starts it: nginx (port 8080) passes every request to fastcgi-mono-server4, which
# hosts 003 (Global.asax, Web.config, bin/, data/). The first request runs Application_Start, which starts
# the Wasp web application on Web.config's Url:Port (http://localhost:8090/). The example plug-ins
# (examples/ExamplePlugIns) are built and their DLL alone copied into data/Plugins, where the host loads them.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
SITE=$PWD/WeltavelWebServerASP/src
RUN=$PWD/.run
mkdir -p "$RUN"
dotnet build "$SITE/WeltavelWebServerASP.vbproj" -nologo -v q
dotnet build examples/ExamplePlugIns/ExamplePlugIns.vbproj -nologo -v q
mkdir -p "$SITE/data/Plugins"
cp examples/ExamplePlugIns/bin/ExamplePlugIns.dll "$SITE/data/Plugins/"
cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
    access_log $RUN/nginx-access.log;
    server {
        listen 127.0.0.1:8080;
        root $SITE;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
nohup fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:9000 > "$RUN/fastcgi.log" 2>&1 &
nginx -c "$RUN/nginx.conf"
# Until fastcgi-mono-server4 listens nginx answers 502; only a request that reaches the site runs
# Application_Start.
for i in $(seq 1 60); do
    case "$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/)" in 000|502) sleep 1 ;; *) break ;; esac
done
for i in $(seq 1 30); do
    curl -s -o /dev/null http://localhost:8090/test && break
    sleep 1
done
echo "Weltavel Web Server: http://localhost:8090/ (log: $SITE/logs/log.txt)"
