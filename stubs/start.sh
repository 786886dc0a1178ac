#!/usr/bin/env bash
# Starts the portal on this machine: builds the solution, makes the sample setup where it is
# missing, starts the hosts that stand in for the missing servers, then serves src/ with
# fastcgi-mono-server4 behind nginx on 127.0.0.1:8080. Run data lives in run/ at the root
# (ARCHIVE_RUN names another folder). Stop it with: bash stubs/stop.sh
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run=${ARCHIVE_RUN:-$root/run}
mkdir -p "$run/nginx" "$run/logs" "$run/mailpickup" "$run/temp" "$root/src/App_Data"
export MONO_IOMAP=all
[ "${SKIP_BUILD:-}" = 1 ] || dotnet build "$root/GALVENOArchive.sln" -v q -nologo
bash "$root/stubs/stop.sh" >/dev/null 2>&1 || true
if [ ! -f "$run/ci-archive.xml" ]; then
  rm -f "$run/ci-archive.mdb"
  sqlite3 "$run/ci-archive.mdb" < "$root/src/App_Data/ci-archive.sql"
  (cd "$run" && mono "$root/stubs/SampleSetup/bin/Debug/net48/SampleSetup.exe" "$run" > "$run/logs/setup.log")
fi
for s in "$root"/stubs/hosts/*.sh; do bash "$s" "$run"; done
cat > "$root/src/App_Data/portal.config" <<CONF
<appSettings>
  <add key="XmlFilePath" value="$run/ci-archive.xml" />
  <add key="ExchangeStorePath" value="$run/exchange" />
  <add key="CIArchiveTempPath" value="$run/temp/" />
</appSettings>
CONF
cat > "$root/src/App_Data/smtp.config" <<CONF
<smtp deliveryMethod="SpecifiedPickupDirectory" from="archive@archive.test">
  <specifiedPickupDirectory pickupDirectoryLocation="$run/mailpickup" />
</smtp>
CONF
cat > "$run/nginx/nginx.conf" <<CONF
worker_processes 1;
pid $run/nginx/nginx.pid;
error_log $run/logs/nginx-error.log;
events { worker_connections 256; }
http {
  access_log $run/logs/nginx-access.log;
  client_body_temp_path $run/nginx/body;
  fastcgi_temp_path $run/nginx/fastcgi;
  proxy_temp_path $run/nginx/proxy;
  uwsgi_temp_path $run/nginx/uwsgi;
  scgi_temp_path $run/nginx/scgi;
  include /etc/nginx/mime.types;
  client_max_body_size 50m;
  server {
    listen 127.0.0.1:8080;
    root $root/src;
    index logon.aspx;
    location ~ /(bin|obj|App_Data)/ { deny all; }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9001;
      fastcgi_read_timeout 600s;
    }
  }
}
CONF
# The host runs from a copy whose config keeps the process alive when a finalizer throws: Mono's LDAP
# connections (System.DirectoryServices) can throw from their finalizer, which would end the host.
mkdir -p "$run/fastcgi"
cp /usr/lib/mono/4.5/fastcgi-mono-server4.exe "$run/fastcgi/"
cat > "$run/fastcgi/fastcgi-mono-server4.exe.config" <<CONF
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <dllmap dll="fpm_helper" target="libfpm_helper.so"/>
  <runtime><legacyUnhandledExceptionPolicy enabled="1"/></runtime>
</configuration>
CONF
nohup mono "$run/fastcgi/fastcgi-mono-server4.exe" /applications=/:"$root/src/" /socket=tcp:127.0.0.1:9001 \
  /logfile="$run/logs/fastcgi.log" /loglevels=Standard > "$run/logs/fastcgi.out" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx/nginx.conf"
for i in $(seq 1 60); do
  code=$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/logon.aspx || true)
  [ "$code" != 000 ] && [ "$code" != 502 ] && break
  sleep 1
done
echo "The portal answers at http://127.0.0.1:8080/logon.aspx  (stop it with: bash stubs/stop.sh)"
