#!/usr/bin/env bash
# Builds the site and serves it on http://127.0.0.1:8090/ with fastcgi-mono-server4 behind nginx, beside the
# SQL Server stand-in on the port that src/web.config names, with its database in .run/site.db. Ctrl+C stops it all.
set -e
root=$(cd "$(dirname "$0")" && pwd)
run=$root/.run
mkdir -p "$run"
for project in src/App.vbproj stubs/SqlServer/SqlServer.vbproj; do
  dotnet build "$root/$project" -v q --nologo --disable-build-servers
done
export PATH=$root/stubs:$PATH
trap 'kill $(jobs -p) 2>/dev/null' EXIT
trap exit INT TERM
cat > "$run/nginx.conf" <<CONF
daemon off; master_process off; pid $run/nginx.pid; error_log $run/nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8090;
    location / {
      root $root/src; index Default.aspx;
      fastcgi_pass 127.0.0.1:9090; include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
mono "$root/stubs/SqlServer/bin/Debug/net48/SqlServer.exe" "$(grep -o '127.0.0.1,[0-9]*' "$root/src/web.config" | cut -d, -f2)" \
  "$run/site.db" "$root/src/App_Data/SiteSettings.sql" &
fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9090 &
nginx -c "$run/nginx.conf" &
wait
