# Shared by test.sh and start.sh: installs and starts the services the application uses.
# PostgreSQL 15 (Debian), the SQL Server stand-in (stubs/TdsServer) on 127.0.0.1:14330 and, for the
# web pages, fastcgi-mono-server4 behind nginx on 127.0.0.1.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
RUN="$ROOT/.run"; mkdir -p "$RUN"
TDS_PORT=14330
export MONO_IOMAP=all

need() { # package names whose command is missing
  local miss=()
  command -v mono >/dev/null || miss+=(mono-complete)
  command -v pg_ctlcluster >/dev/null || miss+=(postgresql)
  if [ "${1:-}" = web ]; then
    command -v nginx >/dev/null || miss+=(nginx-light)
    command -v fastcgi-mono-server4 >/dev/null || miss+=(mono-fastcgi-server4)
  fi
  if [ ${#miss[@]} -gt 0 ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${miss[@]}" >/dev/null || return 1
  fi
}

start_pg() {
  if ! pg_lsclusters -h | grep -q online; then
    pg_ctlcluster 15 main start || return 1
    echo pg >> "$RUN/started"
  fi
  su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='achievements'\"" | grep -q 1 ||
    su postgres -c "psql -qc \"CREATE ROLE achievements LOGIN PASSWORD 'achievements'\""
}

pgconn() { echo "Host=127.0.0.1;Username=achievements;Password=achievements;Database=$1"; }

# $1: database; $2: "fresh" to drop it first. Creates it with the schema where it is new.
make_db() {
  [ "${2:-}" = fresh ] && su postgres -c "dropdb --if-exists $1"
  if ! su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname='$1'\"" | grep -q 1; then
    su postgres -c "createdb -O achievements $1" || return 1
    for f in "$ROOT/src/App_Data/schema.sql" "$ROOT/stubs/IGWebAppSecure/logins.sql"; do
      dotnet "$ROOT/stubs/TdsServer/bin/TdsServer.dll" script "$f" "$(pgconn "$1")" || return 1
    done
  fi
}

build() {
  dotnet build "$ROOT/stubs/TdsServer/TdsServer.vbproj" -nologo -v q -o "$ROOT/stubs/TdsServer/bin" >/dev/null || return 1
  dotnet build "$ROOT/src/Achievements.vbproj" -nologo -v q >/dev/null || return 1
}

start_tds() { # $1: database
  nohup dotnet "$ROOT/stubs/TdsServer/bin/TdsServer.dll" listen $TDS_PORT "$(pgconn "$1")" > "$RUN/tds.log" 2>&1 &
  echo $! > "$RUN/tds.pid"
  for _ in $(seq 50); do grep -q listening "$RUN/tds.log" && return 0; sleep 0.2; done
  cat "$RUN/tds.log"; return 1
}

stop_all() {
  [ -f "$RUN/web.pid" ] && kill $(cat "$RUN/web.pid") 2>/dev/null
  [ -f "$RUN/nginx.pid" ] && kill $(cat "$RUN/nginx.pid") 2>/dev/null
  [ -f "$RUN/tds.pid" ] && kill $(cat "$RUN/tds.pid") 2>/dev/null
  grep -qx pg "$RUN/started" 2>/dev/null && pg_ctlcluster 15 main stop
  rm -f "$RUN"/*.pid "$RUN/started"
}

WEB_PORT=${WEB_PORT:-8080}
start_web() {
  mkdir -p "$RUN/tmp"
  sed -e "s/WEB_PORT/$WEB_PORT/" -e "s/FCGI_PORT/$((WEB_PORT + 1))/" "$ROOT/nginx.conf" > "$RUN/nginx.conf"
  nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$((WEB_PORT + 1)) > "$RUN/web.log" 2>&1 &
  echo $! > "$RUN/web.pid"
  nginx -p "$RUN/" -c "$RUN/nginx.conf" || return 1
  for _ in $(seq 100); do
    curl -s -o /dev/null -m 60 "http://127.0.0.1:$WEB_PORT/MilestoneQuery.aspx" && return 0; sleep 0.5
  done
  cat "$RUN/web.log"; return 1
}
