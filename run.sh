#!/usr/bin/env bash
# Builds the Duo page's site and starts it on 127.0.0.1 with what it needs: the SQLite database, the Duo service
# stand-in, fastcgi-mono-server4 and nginx in front of it.
#   bash run.sh start   serves the site until Ctrl-C and prints the sign-in stand-in's address to open
#   bash run.sh test    runs the tests against it, stops what it started, exits non-zero on any failure
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD

# host/nginx.conf names the same two ports of the site and fastcgi-mono-server4.
site_port=8484
fastcgi_port=9494
duo_port=8585
duo_integration_key=DISTANDIN00000000001
duo_secret_key=stand-in-secret-key-0000000000000000000
database=$root/src/App_Data/security.db

install() {
    local packages="mono-fastcgi-server4 nginx-light libmono-sqlite4.0-cil sqlite3 curl"
    if ! dpkg -s $packages > /dev/null 2>&1; then
        apt-get update
        DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
    fi
    npm ci --no-audit --no-fund
}

build() {
    mkdir -p src/App_JScript
    cp node_modules/jquery/dist/jquery.min.js src/App_JScript/jquery-1.12.4.min.js
    cp stubs/logon.aspx src/logon.aspx
    dotnet build src/App.vbproj -nologo
    dotnet build stubs/DuoService/DuoService.vbproj -nologo
}

create_database() {
    rm -f "$database"
    sqlite3 "$database" ".read src/App_Data/schema.sql" \
        ".param set @list 'Network Devices'" \
        ".param set @ikey '$duo_integration_key'" \
        ".param set @skey '$duo_secret_key'" \
        ".param set @host '127.0.0.1:$duo_port'" \
        "INSERT INTO PasswordLists (PasswordList) VALUES (@list);" \
        "INSERT INTO SystemSettings (DuoIntegrationKey, DuoSecretKey, DuoAPIHostName) VALUES (@ikey, @skey, @host);"
}

pids=()
stop() {
    nginx -p "$root/run/" -c "$root/host/nginx.conf" -e nginx-error.log -s quit 2> /dev/null || true
    [ ${#pids[@]} -eq 0 ] || kill "${pids[@]}" 2> /dev/null || true
    wait 2> /dev/null || true
}

start_services() {
    mkdir -p run/temp
    trap stop EXIT
    dotnet stubs/DuoService/bin/Debug/net10.0/DuoService.dll $duo_port stubs/DuoService/users.json $duo_integration_key $duo_secret_key > run/duo-service.log 2>&1 &
    pids+=($!)
    # Mono compiles the VB page markup with vbnc: stubs/vbnc hands that on to the .NET SDK's compiler.
    PATH="$root/stubs:$PATH" fastcgi-mono-server4 --applications=/:"$root/src/" --socket=tcp:127.0.0.1:$fastcgi_port > run/fastcgi.log 2>&1 &
    pids+=($!)
    nginx -p "$root/run/" -c "$root/host/nginx.conf" -e nginx-error.log
    # The first request compiles the pages.
    for _ in $(seq 120); do
        if curl -sf -o /dev/null "http://127.0.0.1:$site_port/logon.aspx" && curl -s -o /dev/null "http://127.0.0.1:$duo_port/device"; then
            return 0
        fi
        sleep 1
    done
    echo "the site did not start; see run/*.log" >&2
    exit 1
}

case "${1:-}" in
    start)
        install; build; create_database; start_services
        echo "Open http://127.0.0.1:$site_port/logon.aspx?UserID=1&FirstName=Jane&Surname=Smith&PasswordListID=1&DuoUserName=jsmith&DuoUsernameReadOnly=False&BruteForceAttempts=3"
        echo "Duo devices: http://127.0.0.1:$duo_port/device (Ctrl-C stops)"
        wait
        ;;
    test)
        install; build; create_database; start_services
        SITE_URL="http://127.0.0.1:$site_port" DUO_URL="http://127.0.0.1:$duo_port" DATABASE="$database" \
            dotnet test tests/Tests.vbproj -nologo --logger "console;verbosity=normal"
        ;;
    *)
        echo "usage: bash run.sh start|test" >&2
        exit 2
        ;;
esac
