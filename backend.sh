#!/usr/bin/env bash
# Runs the project here with its stand-ins (stubs/, see README.md). Everything lives under run/.
#   backend.sh build                  build all parts, the stand-ins and the tests
#   backend.sh up | down              start | stop MariaDB, the Google stand-in and Xvfb; lay out run/
#   backend.sh service start | stop   the Windows service under mono-service
#   backend.sh form [MitNr account]   the form: sync mode, or token mode for one employee
#   backend.sh test                   build, up, run the tests, down
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
export RUN=${RUN:-$ROOT/run}
export GOOGLE_PORT=${GOOGLE_PORT:-3128}
PACKAGES=${NUGET_PACKAGES:-$HOME/.nuget/packages}
# The programs run with their own HOME, in which the stand-in CA is trusted.
export PROGRAM_HOME=$RUN/home MONO_IOMAP=all GOOGLE_CA=$RUN/google/ca.pem MONO_EVENTLOG_TYPE=local:$RUN/eventlog
export https_proxy=http://127.0.0.1:$GOOGLE_PORT no_proxy=127.0.0.1,localhost
export PATH=$ROOT/stubs/browser:$PATH
export DISPLAY=${DISPLAY:-:99}
DB="mariadb --no-defaults --socket=$RUN/db/mysqld.sock -uroot"

wait_for() { for _ in $(seq 1 100); do "$@" >/dev/null 2>&1 && return 0; sleep 0.2; done; echo "timed out: $*" >&2; return 1; }

build() {
  # The restore reaches the package registry directly, not through the Google stand-in.
  env -u https_proxy -u no_proxy dotnet build "$ROOT/Backend.sln" -v q -nologo
}

layout() {
  mkdir -p "$RUN/HW/Service" "$RUN/HW/Programm" "$RUN/Temp" "$RUN/C:" "$PROGRAM_HOME"
  cp -r "$ROOT/GoogleCalendarService/src/bin/Debug/net48/." "$RUN/HW/Service/"
  cp -r "$ROOT/GoogleCalendar/src/bin/Debug/net48/." "$RUN/HW/Programm/"
  cp "$ROOT/stubs/pn-db/hw2000.ini" "$RUN/HW/hw2000.ini"
  # The installed-programs entry that IsInstalled looks for: the MySQL driver is there.
  local key=/etc/mono/registry/LocalMachine/software/microsoft/windows/currentversion/uninstall/mysqlconnectornet
  mkdir -p "$key"
  printf '<values>\n<value name="DisplayName"\ntype="string">MySQL Connector Net 6.8.3</value>\n</values>\n' > "$key/values.xml"
}

db_up() {
  mkdir -p "$RUN/db"
  [ -d "$RUN/db/data/mysql" ] || mariadb-install-db --no-defaults --datadir="$RUN/db/data" --user=root \
    --lower-case-table-names=1 --auth-root-authentication-method=socket >"$RUN/db/install.log" 2>&1
  mariadbd --no-defaults --datadir="$RUN/db/data" --socket="$RUN/db/mysqld.sock" --port=3306 \
    --bind-address=127.0.0.1 --lower-case-table-names=1 --user=root --pid-file="$RUN/db/mysqld.pid" \
    --log-error="$RUN/db/error.log" &
  wait_for $DB -e "SELECT 1"
  $DB -e "CREATE DATABASE IF NOT EXISTS pn_adressen; CREATE USER IF NOT EXISTS 'pn'@'127.0.0.1' IDENTIFIED BY 'pn';
          GRANT ALL ON pn_adressen.* TO 'pn'@'127.0.0.1';"
  $DB pn_adressen < "$ROOT/stubs/pn-db/schema.sql"
}

google_up() {
  local dir=$RUN/google
  mkdir -p "$dir"
  if [ ! -f "$dir/server.pfx" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=Back end stand-in CA" \
      -keyout "$dir/ca.key" -out "$dir/ca.pem" 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -subj "/CN=www.googleapis.com" -keyout "$dir/server.key" -out "$dir/server.csr" 2>/dev/null
    printf 'subjectAltName=DNS:accounts.google.com,DNS:oauth2.googleapis.com,DNS:www.googleapis.com\nextendedKeyUsage=serverAuth\n' > "$dir/ext"
    openssl x509 -req -days 30 -in "$dir/server.csr" -CA "$dir/ca.pem" -CAkey "$dir/ca.key" -CAcreateserial \
      -extfile "$dir/ext" -out "$dir/server.pem" 2>/dev/null
    openssl pkcs12 -export -passout pass: -inkey "$dir/server.key" -in "$dir/server.pem" -out "$dir/server.pfx"
    HOME=$PROGRAM_HOME cert-sync --user "$dir/ca.pem" >/dev/null
  fi
  dotnet "$ROOT/stubs/GoogleServer/bin/Debug/net10.0/GoogleServer.dll" "$GOOGLE_PORT" "$dir/state.json" "$dir/server.pfx" >"$dir/server.log" 2>&1 &
  echo $! > "$dir/pid"
  wait_for bash -c "echo > /dev/tcp/127.0.0.1/$GOOGLE_PORT"
}

up() {
  layout
  db_up
  google_up
  Xvfb "$DISPLAY" -screen 0 1024x768x24 >/dev/null 2>&1 & echo $! > "$RUN/xvfb.pid"
}

down() {
  [ -f "$RUN/service.lock" ] && service_stop || true
  for pid in "$RUN/google/pid" "$RUN/xvfb.pid" "$RUN/db/mysqld.pid"; do
    [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true
    rm -f "$pid"
  done
}

service_start() {
  cd "$RUN" && HOME=$PROGRAM_HOME env -u DISPLAY mono-service -l:"$RUN/service.lock" -m:GoogleCalendar_Service "$RUN/HW/Service/GoogleCalendarService.exe"
}

service_stop() {
  local pid; pid=$(cat "$RUN/service.lock")
  kill "$pid" 2>/dev/null || true
  while kill -0 "$pid" 2>/dev/null; do sleep 0.5; done
  rm -f "$RUN/service.lock"
}

run_tests() {
  build
  down; up
  local xml=$RUN/tests.xml status=0
  HOME=$PROGRAM_HOME mono "$PACKAGES/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    "$ROOT/tests/bin/Debug/net48/Backend.Tests.dll" -noshadow -parallel none -xml "$xml" || status=$?
  down
  python3 - "$xml" <<'PY'
import sys, xml.etree.ElementTree as T
a = T.parse(sys.argv[1]).getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
  return $status
}

case "${1:-}" in
  build) build ;;
  up) up ;;
  down) down ;;
  service) "service_$2" ;;
  form) shift; cd "$RUN/HW/Programm" && HOME=$PROGRAM_HOME mono GoogleCalendar.exe "$@" ;;
  test) run_tests ;;
  *) sed -n '2,8p' "$0"; exit 2 ;;
esac
