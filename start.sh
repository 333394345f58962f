#!/usr/bin/env bash
# Starts the built sites on this machine: fastcgi-mono-server4 behind nginx on 127.0.0.1:${PORT:-8080}.
#   http://127.0.0.1:8080/WebLink/   the public site (003_WebLink/src)
#   http://127.0.0.1:8080/Designer/  the designer site (002_WebLinkDesigner/src/WLWebDesigner)
# Installs the host (Mono, fastcgi-mono-server4, nginx) and the mail server (aiosmtpd) if missing and builds if needed.
# The sites run from copies under $RUN_DIR (default /tmp/weblink-run), with an install folder holding the sample
# configuration; the mail they send lands in $RUN_DIR/mail (a maildir). `bash start.sh stop` stops them.
set -euo pipefail
cd "$(dirname "$0")"
RUN_DIR=${RUN_DIR:-/tmp/weblink-run}
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
SMTP_PORT=${SMTP_PORT:-2525}
if [ "${1:-}" = stop ]; then
  [ -f "$RUN_DIR/nginx.pid" ] && nginx -p "$RUN_DIR" -c "$RUN_DIR/nginx.conf" -s stop || true
  [ -f "$RUN_DIR/fastcgi.pid" ] && kill "$(cat "$RUN_DIR/fastcgi.pid")" 2>/dev/null || true
  [ -f "$RUN_DIR/smtp.pid" ] && kill "$(cat "$RUN_DIR/smtp.pid")" 2>/dev/null || true
  exit 0
fi
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v fastcgi-mono-server4 >/dev/null || need+=(mono-fastcgi-server4)
command -v nginx >/dev/null || need+=(nginx-light)
/usr/bin/python3 -c 'import aiosmtpd' 2>/dev/null || need+=(python3-aiosmtpd)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
fi
[ -f 003_WebLink/src/bin/WebLink.dll ] && [ -f 002_WebLinkDesigner/src/WLWebDesigner/bin/WLWebDesigner.dll ] || dotnet build WebLink.sln -nologo -v:q
export MONO_IOMAP=all MONO_REGISTRY_PATH="$RUN_DIR/registry"
mkdir -p "$RUN_DIR/install" "$RUN_DIR/logs"
# The install folder (registry value InstallPath) holds WebLinkConfig.xml, the logs and the custom files.
# Its virtual directory sends e-mail through this machine's mail server, at SMTP_PORT.
[ -f "$RUN_DIR/install/WebLinkConfig.xml" ] ||
  sed "s/127.0.0.1:2525/127.0.0.1:$SMTP_PORT/" lib/WLConfigUtility/sample/WebLinkConfig.xml > "$RUN_DIR/install/WebLinkConfig.xml"
key="$MONO_REGISTRY_PATH/LocalMachine/software/obnevio/obnevio weblink"
mkdir -p "$key"
printf '<values>\n<value name="InstallPath" type="string">%s/install/</value>\n</values>\n' "$RUN_DIR" > "$key/values.xml"
# One repository server for both sites: a copy of the sample repository (stubs/Obnevio.RepositoryAccess) they share.
[ -d "$RUN_DIR/RepositoryData" ] || cp -r stubs/Obnevio.RepositoryAccess/RepositoryData "$RUN_DIR/"
export ObnevioRepositoryData="$RUN_DIR/RepositoryData"
# The IIS stand-in (stubs/Microsoft.Web.Administration) describes the sites served here from this file.
export IIS_SITES_CONFIG="$RUN_DIR/applicationHost.config"
printf '<configuration><system.applicationHost><sites>\n<site name="Default Web Site" id="1"><application path="/WebLink" /><application path="/Designer" />\n<bindings><binding protocol="http" bindingInformation="127.0.0.1:%s:" /></bindings></site>\n</sites></system.applicationHost></configuration>\n' "$PORT" > "$IIS_SITES_CONFIG"
for site in WebLink:003_WebLink/src Designer:002_WebLinkDesigner/src/WLWebDesigner; do
  name=${site%%:*}; dir=${site#*:}
  rm -rf "${RUN_DIR:?}/$name"; mkdir -p "$RUN_DIR/$name"
  (cd "$dir" && tar --exclude=./obj -cf - .) | tar -C "$RUN_DIR/$name" -xf -
done
cat > "$RUN_DIR/nginx.conf" <<CONF
worker_processes 1;
pid $RUN_DIR/nginx.pid;
error_log $RUN_DIR/logs/nginx-error.log;
events { worker_connections 64; }
http {
  access_log $RUN_DIR/logs/nginx-access.log;
  client_max_body_size 50m;
  client_body_temp_path $RUN_DIR/nginx-body; fastcgi_temp_path $RUN_DIR/nginx-fastcgi;
  proxy_temp_path $RUN_DIR/nginx-proxy; uwsgi_temp_path $RUN_DIR/nginx-uwsgi; scgi_temp_path $RUN_DIR/nginx-scgi;
  server {
    listen 127.0.0.1:$PORT;
    location = / { return 302 /WebLink/; }
    # The site's root serves its home page, the default document of its web.config.
    location = /WebLink { return 302 /WebLink/; }
    location = /WebLink/ { rewrite ^ /WebLink/Welcome.aspx last; }
    location = /Designer/ { return 302 /Designer/Index.aspx; }
    # The sites' custom files (designer themes, search forms, previews) are those of the install folder.
    location ~ ^/(WebLink|Designer)/CustomFiles/(.*)\$ { alias $RUN_DIR/install/CustomFiles/\$2; }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_index Default.aspx;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
fastcgi-mono-server4 /applications="/WebLink/:$RUN_DIR/WebLink,/Designer/:$RUN_DIR/Designer" \
  /socket=tcp:127.0.0.1:$FCGI_PORT /logfile="$RUN_DIR/logs/fastcgi.log" /loglevels=Standard > "$RUN_DIR/logs/fastcgi.out" 2>&1 &
echo $! > "$RUN_DIR/fastcgi.pid"
# The mail server: Debian's aiosmtpd keeps each message it receives as a file of the maildir $RUN_DIR/mail.
/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$RUN_DIR/mail" > "$RUN_DIR/logs/smtp.out" 2>&1 &
echo $! > "$RUN_DIR/smtp.pid"
nginx -p "$RUN_DIR" -c "$RUN_DIR/nginx.conf"
echo "WebLink: http://127.0.0.1:$PORT/WebLink/   Designer: http://127.0.0.1:$PORT/Designer/   Mail: $RUN_DIR/mail/new/"
