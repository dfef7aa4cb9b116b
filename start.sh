#!/usr/bin/env bash
# Builds the site and starts it on http://127.0.0.1:8080/AspxMigradorFicheros.aspx (sign-in
# admin/admin): the Livelink stand-in, fastcgi-mono-server4 and nginx with Basic sign-in. Its data
# (database, stored files, logs) lives in datos/; the database is made from
# src/App_Data/esquema.sql when missing. "./start.sh stop" stops what it started.
set -eu
raiz=$(cd "$(dirname "$0")" && pwd)
datos="$raiz/datos"
mkdir -p "$datos"
cd "$datos"
for fichero in nginx.pid fastcgi.pid livelink.pid; do
    pid=$(cat $fichero 2>/dev/null) || continue
    kill "$pid" 2>/dev/null || true
    while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
    rm -f $fichero
done
[ "${1:-}" = stop ] && exit 0

dotnet build "$raiz/src/App.vbproj" -nologo -v q
dotnet build "$raiz/stubs/Sustitutos.vbproj" -nologo -v q
[ -f plan.db ] || sqlite3 plan.db ".read $raiz/src/App_Data/esquema.sql" \
    "INSERT INTO USUARIO (LOGIN, SUPERADMINISTRADOR) VALUES ('admin', 1), ('usuario', 0);"
printf 'admin:{PLAIN}admin\nusuario:{PLAIN}usuario\n' > htpasswd
livelink=$(sed -n 's/.*key="LIVELINK_URL" value="\([^"]*\)".*/\1/p' "$raiz/src/Web.config")
nohup mono "$raiz/src/bin/Sustitutos.exe" "$livelink" livelink > livelink.log 2>&1 &
echo $! > livelink.pid
nohup fastcgi-mono-server4 --applications=/:"$raiz/src" --socket=tcp:127.0.0.1:9000 < /dev/null > fastcgi.log 2>&1 &
echo $! > fastcgi.pid
cat > nginx.conf <<CONF
user www-data;
pid $datos/nginx.pid;
error_log $datos/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $raiz/src;
        auth_basic "Migrador de ficheros";
        auth_basic_user_file $datos/htpasswd;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_param REMOTE_USER \$remote_user;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
nginx -p "$datos" -c "$datos/nginx.conf"
# The first request compiles the page; the start ends when it answers.
for i in $(seq 90); do
    curl -sf -o /dev/null -u admin:admin http://127.0.0.1:8080/AspxMigradorFicheros.aspx && break
    sleep 1
done
echo "http://127.0.0.1:8080/AspxMigradorFicheros.aspx (admin / admin)"
