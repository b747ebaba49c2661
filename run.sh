#!/usr/bin/env bash
# NorlaDor's commands: ./run.sh test | install | start | stop (see README.md).
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
postgres="Host=127.0.0.1;Username=norlador;Password=norlador;Database=norlador"
mkdir -p .run

# Installs what is missing, starts PostgreSQL and the SQL Server stand-in unless they run already,
# and notes in .run/started what it started, for ./run.sh stop.
prepare() {
  if ! command -v mono-service >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mono-4.0-service postgresql >/dev/null
  fi
  if ! pg_lsclusters -h | grep -q "^15 *main .*online"; then
    pg_ctlcluster 15 main start
    echo postgresql >> .run/started
  fi
  local schema=()
  if ! su postgres -c "psql -Atc \"select 1 from pg_database where datname = 'norlador'\"" | grep -q 1; then
    su postgres -c "psql -qc \"create role norlador login superuser password 'norlador'\"" 2>/dev/null || true
    su postgres -c "createdb -O norlador norlador"
    schema=(db/schema.sql)
  fi
  dotnet build -v q -nologo stubs/SqlServer
  if ! (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null; then
    nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$postgres" 1433 "${schema[@]}" > .run/sqlserver.log 2>&1 &
    echo "sqlserver $!" >> .run/started
    for _ in $(seq 60); do
      (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && return
      kill -0 $! 2>/dev/null || break
      sleep 0.5
    done
    cat .run/sqlserver.log; exit 1
  fi
}

case "${1:-}" in
  test)
    prepare
    dotnet build -v q -nologo tests
    packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
    events=$(mktemp -d)
    set +e
    MONO_EVENTLOG_TYPE=local:$events mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/NorlaDor.Tests.dll | tee .run/tests.log
    rc=${PIPESTATUS[0]}
    set -e
    sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' .run/tests.log |
      while read -r total errors failed skipped; do echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; done
    exit "$rc" ;;
  install)
    dotnet build -v q -nologo src
    PATH="$root/stubs:$PATH" mono /usr/lib/mono/4.5/installutil.exe src/bin/Debug/net48/NorlaDor.exe ;;
  start)
    prepare
    dotnet build -v q -nologo src
    mkdir -p eventlog
    cd src/bin/Debug/net48
    MONO_EVENTLOG_TYPE=local:$root/eventlog exec mono-service --no-daemon -l:"$root/.run/norlador.lock" NorlaDor.exe ;;
  stop)
    while read -r what pid; do
      if [ "$what" = sqlserver ]; then kill "$pid" 2>/dev/null || true; else pg_ctlcluster 15 main stop; fi
    done < <(tac .run/started 2>/dev/null)
    rm -f .run/started ;;
  *)
    echo "usage: $0 test | install | start | stop" >&2; exit 2 ;;
esac
