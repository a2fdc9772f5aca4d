# Starts and stops what the tests and the page run on: a PostgreSQL of its own loaded with
# src/App_Data/shopaid.sql, and the page's host, fastcgi-mono-server4 behind nginx, serving src/
# at http://127.0.0.1:8080/shopaid/. Sourced by test.sh and start.sh.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
RUN=/tmp/fennoren-bill
PG_BIN=$(ls -d /usr/lib/postgresql/*/bin | tail -n 1)
PG_PORT=5433
FASTCGI_PORT=9000
WEB_PORT=8080
PAGE_URL=http://127.0.0.1:$WEB_PORT/shopaid/PelroNo.aspx

start_db() {
    rm -rf "$RUN/pg"
    mkdir -p "$RUN/pg"
    chown postgres "$RUN/pg"
    su postgres -c "$PG_BIN/initdb -D $RUN/pg/data -A trust -U postgres" >/dev/null
    su postgres -c "$PG_BIN/pg_ctl -D $RUN/pg/data -o '-p $PG_PORT -k $RUN/pg -c listen_addresses=127.0.0.1' -l $RUN/pg/log -w start" >/dev/null
    psql -h 127.0.0.1 -p $PG_PORT -U postgres -q -c "CREATE DATABASE shopaid"
    psql -h 127.0.0.1 -p $PG_PORT -U postgres -d shopaid -q -v ON_ERROR_STOP=1 -f "$ROOT/src/App_Data/shopaid.sql"
}

start_web() {
    mkdir -p "$RUN/nginx"
    cat > "$RUN/nginx/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/nginx/body;
    fastcgi_temp_path $RUN/nginx/fastcgi;
    proxy_temp_path $RUN/nginx/proxy;
    uwsgi_temp_path $RUN/nginx/uwsgi;
    scgi_temp_path $RUN/nginx/scgi;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $ROOT/src;
        location /shopaid/ {
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
    fastcgi-mono-server4 /applications=/shopaid:"$ROOT/src" /socket=tcp:127.0.0.1:$FASTCGI_PORT >"$RUN/fastcgi.log" 2>&1 &
    FASTCGI_PID=$!
    nginx -c "$RUN/nginx/nginx.conf" &
    NGINX_PID=$!
    # Ready once the host answers for the page (the first request also compiles it).
    for _ in $(seq 60); do
        case $(curl -s -o /dev/null -w '%{http_code}' "$PAGE_URL") in
            000|502) sleep 1 ;;
            *) return 0 ;;
        esac
    done
    echo "the page's host did not start: see $RUN" >&2
    return 1
}

stop_all() {
    [ -n "${NGINX_PID:-}" ] && kill "$NGINX_PID" 2>/dev/null
    [ -n "${FASTCGI_PID:-}" ] && kill "$FASTCGI_PID" 2>/dev/null
    [ -f "$RUN/pg/data/postmaster.pid" ] && su postgres -c "$PG_BIN/pg_ctl -D $RUN/pg/data -m fast stop" >/dev/null
    return 0
}
