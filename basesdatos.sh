#!/usr/bin/env bash
# Starts PostgreSQL (as the postgres user, in a new data folder) when none answers on PGHOST:PGPORT,
# creates the library's three databases afresh with their schemas and the update service's stand-in,
# loads the data file given first (if any), points the library at the databases and runs the command.
# Usage: bash basesdatos.sh [data.sql] command ...
set -euo pipefail
cd "$(dirname "$0")"
export PGHOST=${PGHOST:-127.0.0.1} PGPORT=${PGPORT:-5432} PGUSER=${PGUSER:-postgres}
export PGOPTIONS=${PGOPTIONS:---client-min-messages=warning}
if ! pg_isready -q; then
    bin=$(ls -d /usr/lib/postgresql/*/bin | tail -n 1)
    datos=$(mktemp -d /tmp/comunsolderel-pg.XXXXXX)
    chown postgres "$datos"
    runuser -u postgres -- "$bin/initdb" -A trust -U "$PGUSER" -D "$datos" >/dev/null
    runuser -u postgres -- "$bin/pg_ctl" -D "$datos" -l "$datos/log" -o "-p $PGPORT -k $datos" -w start >/dev/null
fi
for bd in coasvd planeamiento oficinaconcursos; do
    dropdb --if-exists "$bd"
    createdb "$bd"
    psql -q -v ON_ERROR_STOP=1 -d "$bd" -f "src/sql/$bd.sql"
done
psql -q -v ON_ERROR_STOP=1 -d planeamiento -f stubs/actualizacion-planeamiento.sql
conexion="Host=$PGHOST;Port=$PGPORT;Username=$PGUSER"
export COASVD_DB="$conexion;Database=coasvd"
export PLANEAMIENTO_DB="$conexion;Database=planeamiento"
export OFICINACONCURSOS_DB="$conexion;Database=oficinaconcursos"
case "${1:-}" in *.sql) psql -q -v ON_ERROR_STOP=1 -d coasvd -f "$1"; shift ;; esac
exec "$@"
