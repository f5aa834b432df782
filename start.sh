#!/usr/bin/env bash
# Starts the program on this machine and stays up until stopped (Ctrl+C):
# the SQL Server stand-in (stubs/SqlServer; a new database from src/App_Data when none),
# slapd as the Active Directory domain that adding an AD security group searches (stubs/Ldap),
# fastcgi-mono-server4 with src/ as the web root, and nginx on 127.0.0.1; the self-destruct site
# stand-in (stubs/SelfDestructSite, messages kept in $DATA_DIR/selfdestruct), Debian's aiosmtpd
# as the mail server (mails kept as a Maildir in $DATA_DIR/mail) and the pwned-passwords stand-in
# (stubs/PwnedPasswords, a proxy for SystemSettings.ProxyServer, with a certificate from an authority
# that the web server trusts).
# Settings: HTTP_PORT (default 8080), HTTPS_PORT (HTTP_PORT + 10000, self-signed certificate),
# FASTCGI_PORT (9000), LDAP_PORT (3890), SELFDESTRUCT_PORT (8081), SMTP_PORT (8025), PWNED_PORT
# (8082), DATA_DIR (.data); the SQL Server port is the one in src/Web.config's connection string.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
HTTP_PORT=${HTTP_PORT:-8080}
HTTPS_PORT=${HTTPS_PORT:-$((HTTP_PORT + 10000))}
FASTCGI_PORT=${FASTCGI_PORT:-9000}
LDAP_PORT=${LDAP_PORT:-3890}
SELFDESTRUCT_PORT=${SELFDESTRUCT_PORT:-8081}
SMTP_PORT=${SMTP_PORT:-8025}
PWNED_PORT=${PWNED_PORT:-8082}
DATA_DIR=${DATA_DIR:-$ROOT/.data}
SQL_PORT=$(grep -o 'Data Source=127.0.0.1,[0-9]*' src/Web.config | cut -d, -f2)
export MONO_IOMAP=all
# The code keeps encrypted bytes in strings through Encoding.Default, which must keep every byte as
# Windows' ANSI code page does: Mono takes Windows-1252 from this locale (README's install line).
export LANG=en_US.ISO-8859-1 LC_ALL=en_US.ISO-8859-1
mkdir -p "$DATA_DIR/nginx"
[ -f "$DATA_DIR/nginx/cert.pem" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=127.0.0.1 \
    -keyout "$DATA_DIR/nginx/key.pem" -out "$DATA_DIR/nginx/cert.pem" 2>/dev/null
# The pwned-passwords stand-in's certificate for api.pwnedpasswords.com, signed by an authority that
# Mono trusts from the user store under XDG_CONFIG_HOME, which the web server is run with.
PWNED=$DATA_DIR/pwned
mkdir -p "$PWNED"
if [ ! -f "$PWNED/cert.pfx" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Pwned Passwords stand-in CA" \
        -keyout "$PWNED/ca.key" -out "$PWNED/ca.pem" 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -subj /CN=api.pwnedpasswords.com -keyout "$PWNED/key.pem" -out "$PWNED/req.pem" 2>/dev/null
    openssl x509 -req -days 3650 -in "$PWNED/req.pem" -CA "$PWNED/ca.pem" -CAkey "$PWNED/ca.key" -CAcreateserial \
        -extfile <(echo subjectAltName=DNS:api.pwnedpasswords.com) -out "$PWNED/cert.pem" 2>/dev/null
    openssl pkcs12 -export -legacy -in "$PWNED/cert.pem" -inkey "$PWNED/key.pem" -passout pass:pwned -out "$PWNED/cert.pfx"
    XDG_CONFIG_HOME="$PWNED/config" cert-sync --user "$PWNED/ca.pem" >"$PWNED/cert-sync.log"
fi
# The SQLite store that a passive node (Web.config's PassiveNode) writes its audit rows to.
[ -f src/App_Data/HighAvailability.db ] || python3 -c 'import sqlite3, sys; sqlite3.connect(sys.argv[1]).executescript(open(sys.argv[2]).read())' \
    src/App_Data/HighAvailability.db src/App_Data/HighAvailability.sql

dotnet build stubs/SqlServer -v q -nologo >"$DATA_DIR/build.log" 2>&1 || { cat "$DATA_DIR/build.log"; exit 1; }
dotnet build stubs/SelfDestructSite -v q -nologo >>"$DATA_DIR/build.log" 2>&1 || { cat "$DATA_DIR/build.log"; exit 1; }
dotnet build stubs/PwnedPasswords -v q -nologo >>"$DATA_DIR/build.log" 2>&1 || { cat "$DATA_DIR/build.log"; exit 1; }
dotnet build src -v q -nologo >>"$DATA_DIR/build.log" 2>&1 || { cat "$DATA_DIR/build.log"; exit 1; }

pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT INT TERM

mono stubs/SqlServer/bin/SqlServer.exe --port "$SQL_PORT" --db "$DATA_DIR/passwordstate.db" \
    --schema src/App_Data/Schema.sql >"$DATA_DIR/sqlserver.log" 2>&1 &
pids+=($!)
for _ in $(seq 100); do grep -q listening "$DATA_DIR/sqlserver.log" && break; sleep 0.2; done

# The directory: suffix dc=corp,dc=test, written to by cn=admin (password admin), read by
# cn=reader (password reader); a search with no base (an LDAP:// path naming only the server)
# searches the suffix, as Active Directory searches its default naming context.
mkdir -p "$DATA_DIR/ldap/db"
cat >"$DATA_DIR/ldap/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include $ROOT/stubs/Ldap/ad.schema
pidfile $DATA_DIR/ldap/slapd.pid
modulepath /usr/lib/ldap
moduleload back_mdb
defaultsearchbase dc=corp,dc=test
database mdb
directory $DATA_DIR/ldap/db
suffix dc=corp,dc=test
rootdn cn=admin,dc=corp,dc=test
rootpw admin
CONF
[ -f "$DATA_DIR/ldap/db/data.mdb" ] || slapadd -f "$DATA_DIR/ldap/slapd.conf" -l stubs/Ldap/base.ldif
slapd -h ldap://127.0.0.1:"$LDAP_PORT"/ -f "$DATA_DIR/ldap/slapd.conf" -d 0 >"$DATA_DIR/ldap/slapd.log" 2>&1 &
pids+=($!)

mono stubs/SelfDestructSite/bin/SelfDestructSite.exe --port "$SELFDESTRUCT_PORT" --dir "$DATA_DIR/selfdestruct" \
    >"$DATA_DIR/selfdestruct.log" 2>&1 &
pids+=($!)
# Debian's python3-aiosmtpd lives with Debian's own python3.
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:"$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$DATA_DIR/mail" \
    >"$DATA_DIR/smtp.log" 2>&1 &
pids+=($!)
mono stubs/PwnedPasswords/bin/PwnedPasswords.exe --port "$PWNED_PORT" --cert "$PWNED/cert.pfx" --password pwned \
    --list stubs/PwnedPasswords/passwords.txt >"$DATA_DIR/pwned.log" 2>&1 &
pids+=($!)

# The web server is started again whenever it stops, as a service manager would: Mono can abort
# after the application restarts, and a restart of the program stops this process (its pid is in
# DATA_DIR/fastcgi.pid).
(
    trap 'kill "$(cat "$DATA_DIR/fastcgi.pid")" 2>/dev/null; exit' TERM
    while :; do
        XDG_CONFIG_HOME="$PWNED/config" fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" \
            >>"$DATA_DIR/fastcgi.log" 2>&1 &
        echo $! >"$DATA_DIR/fastcgi.pid"
        wait $! || true
        sleep 1
    done
) &
pids+=($!)

cat >"$DATA_DIR/nginx/nginx.conf" <<CONF
daemon off;
worker_processes 1;
pid $DATA_DIR/nginx/nginx.pid;
error_log $DATA_DIR/nginx/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $DATA_DIR/nginx/body;
    fastcgi_temp_path $DATA_DIR/nginx/fastcgi;
    client_max_body_size 100m;
    server {
        listen 127.0.0.1:$HTTP_PORT;
        listen 127.0.0.1:$HTTPS_PORT ssl;
        ssl_certificate $DATA_DIR/nginx/cert.pem;
        ssl_certificate_key $DATA_DIR/nginx/key.pem;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
        }
    }
}
CONF
nginx -c "$DATA_DIR/nginx/nginx.conf" &
pids+=($!)
echo "Started: http://127.0.0.1:$HTTP_PORT/"
wait -n
