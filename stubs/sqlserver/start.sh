#!/usr/bin/env bash
# Starts the SQL Server stand-in (for tests and the example only; not a real server) on PostgreSQL.
# Usage: stubs/sqlserver/start.sh [schema.sql]   (env: STANDIN_PORT, default 1433; STANDIN_DATABASE, default caja)
set -euo pipefail
dir="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
schema="${1:-$dir/../../src/BD/schema.sql}"
port="${STANDIN_PORT:-1433}"
database="${STANDIN_DATABASE:-caja}"

# PostgreSQL: start the first cluster if it is not online, and make sure role root exists.
read -r ver cluster status < <(pg_lsclusters --no-header | awk 'NR==1 {print $1, $2, $4}')
if [ "$status" != "online" ]; then pg_ctlcluster "$ver" "$cluster" start; fi
if [ "$(id -u)" = 0 ]; then
  if ! runuser -u postgres -- psql -Atc "SELECT 1 FROM pg_roles WHERE rolname='root'" | grep -q 1; then
    runuser -u postgres -- createuser -s root
  fi
fi

# Stop a previous stand-in.
if [ -f "$dir/standin.pid" ]; then
  kill "$(cat "$dir/standin.pid")" 2>/dev/null || true
  rm -f "$dir/standin.pid"
  sleep 1
fi

dotnet build -c Release "$dir/SqlServerStandIn.csproj" > "$dir/build.log" 2>&1 || { cat "$dir/build.log"; exit 1; }

args=(--port "$port" --database "$database")
if [ -f "$schema" ]; then args+=(--schema "$(cd "$(dirname "$schema")" && pwd)/$(basename "$schema")"); else echo "no schema at $schema; starting with an empty database"; fi
nohup dotnet "$dir/bin/Release/net10.0/SqlServerStandIn.dll" "${args[@]}" > "$dir/standin.log" 2>&1 &
echo $! > "$dir/standin.pid"

for _ in $(seq 1 120); do
  if (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "stand-in listening on 127.0.0.1:$port (log: $dir/standin.log)"; exit 0; fi
  if ! kill -0 "$(cat "$dir/standin.pid")" 2>/dev/null; then echo "stand-in exited:"; cat "$dir/standin.log"; exit 1; fi
  sleep 0.5
done
echo "stand-in did not start listening within 60 s"; cat "$dir/standin.log"; exit 1
