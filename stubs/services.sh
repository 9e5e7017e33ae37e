# Starts what LorvoLio needs here and cannot have for real: a display (Xvfb), a throwaway
# PostgreSQL cluster on loopback and the SQL Server stand-in (stubs/SqlServer) with db/schema.sql.
# Source it, as root, from the checkout's root:  source stubs/services.sh
# It exports DISPLAY, MONO_IOMAP=all and LORVOLIO_SQL, the connection string that the program
# takes; parar_servicos stops what it started.
PG_PORT=${PG_PORT:-54329}
SQL_PORT=${SQL_PORT:-14330}
SERVICOS_DIR=$(mktemp -d)
SERVICOS_PIDS=()

parar_servicos() {
    [ ${#SERVICOS_PIDS[@]} -gt 0 ] && kill "${SERVICOS_PIDS[@]}" 2>/dev/null
    runuser -u postgres -- "$PG_BIN/pg_ctl" -D "$SERVICOS_DIR/pg" -m immediate stop >/dev/null 2>&1
    rm -rf "$SERVICOS_DIR"
}

if [ -z "${DISPLAY:-}" ]; then
    # Xvfb takes the first free display and writes its number once it accepts clients.
    Xvfb -displayfd 3 -screen 0 1280x800x24 3>"$SERVICOS_DIR/display" >/dev/null 2>&1 &
    SERVICOS_PIDS+=($!)
    for _ in $(seq 1 50); do [ -s "$SERVICOS_DIR/display" ] && break; sleep 0.2; done
    export DISPLAY=:$(cat "$SERVICOS_DIR/display")
fi
export MONO_IOMAP=all

PG_BIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
chown postgres "$SERVICOS_DIR"
runuser -u postgres -- "$PG_BIN/initdb" -D "$SERVICOS_DIR/pg" -U postgres --auth-local=trust --auth-host=scram-sha-256 >/dev/null
runuser -u postgres -- "$PG_BIN/pg_ctl" -D "$SERVICOS_DIR/pg" -l "$SERVICOS_DIR/pg.log" -w \
    -o "-p $PG_PORT -k $SERVICOS_DIR -c listen_addresses=127.0.0.1" start >/dev/null
psql -q -h "$SERVICOS_DIR" -p "$PG_PORT" -U postgres -c "CREATE ROLE lorvolio LOGIN PASSWORD 'lorvolio'" -c "CREATE DATABASE erp OWNER lorvolio"

dotnet build stubs/SqlServer/SqlServer.vbproj -c Release -nologo -v q >/dev/null
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll "$SQL_PORT" \
    "Host=127.0.0.1;Port=$PG_PORT;Username=lorvolio;Password=lorvolio;Database=erp" db/schema.sql > "$SERVICOS_DIR/sqlserver.log" 2>&1 &
SERVICOS_PIDS+=($!)
for _ in $(seq 1 60); do
    grep -q "a escutar" "$SERVICOS_DIR/sqlserver.log" && break
    sleep 1
done
grep -q "a escutar" "$SERVICOS_DIR/sqlserver.log" || { cat "$SERVICOS_DIR/sqlserver.log"; return 1 2>/dev/null || exit 1; }
export LORVOLIO_SQL="SERVER=127.0.0.1,$SQL_PORT;DATABASE=erp;USER=lorvolio;PWD=lorvolio"
