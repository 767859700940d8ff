#!/usr/bin/env bash
# Starts the SQL Server stand-in: PostgreSQL with the procedures of db/, and stubs/SqlServer
# (a stand-in for SQL Server that speaks TDS) on 127.0.0.1:14330. Run from the repo root; idempotent.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v pg_ctlcluster >/dev/null || [ ! -d /usr/lib/postgresql/15 ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql-15 >/dev/null
fi
pg_ctlcluster 15 main start >/dev/null 2>&1 || true
until su postgres -c "pg_isready -q"; do sleep 1; done
if [ -f stubs/SqlServer/stand-in.pid ]; then
  kill "$(cat stubs/SqlServer/stand-in.pid)" 2>/dev/null || true
  rm -f stubs/SqlServer/stand-in.pid
fi
su postgres -c "psql -q -v ON_ERROR_STOP=1" >/dev/null <<'SQL'
SELECT pg_terminate_backend(pid) FROM pg_stat_activity WHERE datname = 'backend' AND pid <> pg_backend_pid();
DROP DATABASE IF EXISTS backend;
DO $$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'backend') THEN
  CREATE ROLE backend LOGIN PASSWORD 'backend'; END IF; END $$;
CREATE DATABASE backend OWNER backend;
SET client_min_messages = warning;
SQL
# Procedures may call procedures of a later file: their bodies are checked when they run, as in pg_dump.
export PGPASSWORD=backend PGOPTIONS="-c check_function_bodies=off"
for f in db/tables.sql db/CDProyecto.sql db/CDLocal.sql db/ProjectImageData.sql db/CDUsuario.sql \
         db/CDFormato.sql db/CDPregunta.sql db/CDEtiqueta.sql db/CDRespuesta.sql db/CDReporte.sql; do
  [ -f "$f" ] && psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U backend -d backend -f "$f" >/dev/null
done
[ "${DB_ONLY:-}" = 1 ] && exit 0
dotnet build -v q -nologo stubs/SqlServer/SqlServer.vbproj -o stubs/SqlServer/bin/out >/dev/null
setsid nohup dotnet stubs/SqlServer/bin/out/SqlServer.dll </dev/null >stubs/SqlServer/stand-in.log 2>&1 &
echo $! > stubs/SqlServer/stand-in.pid
for i in $(seq 1 60); do
  (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && exit 0
  sleep 0.5
done
echo "stand-in did not start; see stubs/SqlServer/stand-in.log" >&2; exit 1
