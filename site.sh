#!/usr/bin/env bash
# The site's commands: ./site.sh build | start | stop | test
#   build  builds every project into build/${BuildTag}site/
#   start  makes a fresh database and starts MariaDB, fastcgi-mono-server4 and nginx on 127.0.0.1
#   stop   stops what start started
#   test   build, start, dotnet test on every project under tests/ (SITE_URL set), stop
# Environment: BuildTag (build tree, e.g. "me/"), PORT (nginx, 8080), FCGI_PORT (9000), DB_PORT (3307),
#   S3_PORT (4568: the local S3 server, s3rver from npm, that the S3 folder mapping uses).
set -u
ROOT="$(cd "$(dirname "$0")" && pwd)"
export BuildTag="${BuildTag:-}"
PORT="${PORT:-8080}"
FCGI_PORT="${FCGI_PORT:-9000}"
DB_PORT="${DB_PORT:-3307}"
S3_PORT="${S3_PORT:-4568}"
BUILD="$ROOT/build/${BuildTag}"
SITE="${BUILD}site"
RUN="${BUILD}run"
DATA="${BUILD}db"
MAIL="${BUILD}mail"
export MONO_IOMAP=all
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1 DOTNET_SKIP_FIRST_TIME_EXPERIENCE=1

log() { echo "[site] $*"; }

build() {
  log "building Enterprise.sln into $SITE"
  dotnet build "$ROOT/Enterprise.sln" -nologo -v:q -clp:ErrorsOnly
}

sql() { mariadb --no-defaults --socket="$RUN/mysql.sock" -uroot "$@"; }

start_db() {
  rm -rf "$DATA"
  mkdir -p "$DATA" "$RUN"
  log "making a fresh MariaDB data folder in $DATA"
  mariadb-install-db --no-defaults --datadir="$DATA" --user="$(id -un)" --auth-root-authentication-method=normal \
    --skip-test-db >"$RUN/mysql-install.log" 2>&1 || { cat "$RUN/mysql-install.log"; return 1; }
  # Its own temporary folder (internal temporary tables), shared with no other process on the machine.
  rm -rf "$RUN/mysqltmp"; mkdir -p "$RUN/mysqltmp"
  mariadbd --no-defaults --datadir="$DATA" --port="$DB_PORT" --bind-address=127.0.0.1 --socket="$RUN/mysql.sock" \
    --pid-file="$RUN/mysql.pid" --log-error="$RUN/mysql.err" --user="$(id -un)" --max-allowed-packet=64M --tmpdir="$RUN/mysqltmp" \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci </dev/null >/dev/null 2>&1 &
  local i
  for i in $(seq 1 60); do
    mariadb-admin --no-defaults --socket="$RUN/mysql.sock" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
  mariadb-admin --no-defaults --socket="$RUN/mysql.sock" -uroot ping >/dev/null 2>&1 || { cat "$RUN/mysql.err"; return 1; }
  sql -e "CREATE DATABASE dnn CHARACTER SET utf8mb4;
    CREATE USER 'dnn'@'127.0.0.1' IDENTIFIED BY 'dnn'; CREATE USER 'dnn'@'localhost' IDENTIFIED BY 'dnn';
    GRANT ALL ON dnn.* TO 'dnn'@'127.0.0.1'; GRANT ALL ON dnn.* TO 'dnn'@'localhost';" || return 1
  # The stand-in's tables, every part's install script in part order, then the seed.
  local f
  for f in "$ROOT/stubs/DotNetNuke/Install.MariaDB.sql" $(ls "$ROOT"/[0-9][0-9][0-9]_*/src/Install.MariaDB.sql 2>/dev/null | grep -v '/019_') \
           "$ROOT/stubs/DotNetNuke/Seed.MariaDB.sql"; do
    log "running ${f#$ROOT/}"
    sql dnn <"$f" || { log "FAILED: ${f#$ROOT/}"; [ "${f#$ROOT/stubs/}" = "$f" ] || return 1; }
  done
  # The running site's alias is the primary one, so that the absolute links built from it reach this site.
  sql dnn -e "UPDATE PortalAlias SET IsPrimary = 0 WHERE PortalID = 0;
    INSERT IGNORE INTO PortalAlias (PortalID, HTTPAlias, IsPrimary) VALUES (0, '127.0.0.1:$PORT', 1), (0, 'localhost:$PORT', 0);"
}

start_s3() {
  # The S3 service's stand-in: the npm package s3rver (stubs/S3) with the bucket of the S3 folder mapping.
  [ -d "$ROOT/stubs/S3/node_modules/s3rver" ] || ( cd "$ROOT/stubs/S3" && npm ci --no-audit --no-fund >"$RUN/npm.log" 2>&1 ) \
    || { cat "$RUN/npm.log"; return 1; }
  rm -rf "${BUILD}s3"; mkdir -p "${BUILD}s3"
  log "starting the S3 server (s3rver) on 127.0.0.1:$S3_PORT"
  node "$ROOT/stubs/S3/server.js" "${BUILD}s3" "$S3_PORT" </dev/null >"$RUN/s3rver.log" 2>&1 &
  echo $! >"$RUN/s3rver.pid"
  sql dnn -e "UPDATE FolderMappingsSettings SET SettingValue = 'http://127.0.0.1:$S3_PORT' WHERE SettingName = 'ServiceURL';"
}

start() {
  stop >/dev/null 2>&1
  [ -f "$SITE/Default.aspx" ] || { log "no site in $SITE: run ./site.sh build first"; return 1; }
  mkdir -p "$RUN/nginx" "$MAIL" "$SITE/Portals/0"
  start_db || return 1
  start_s3 || return 1
  # ASP.NET's compiled pages go to a folder of this site's own, so that sites of other build tags don't share it.
  rm -rf "$RUN/aspnet"; mkdir -p "$RUN/aspnet"
  # Machine keys of this start: forms cookies and view state stay valid when the application restarts.
  local vkey dkey
  vkey=$(od -An -tx1 -N64 /dev/urandom | tr -d ' \n'); dkey=$(od -An -tx1 -N32 /dev/urandom | tr -d ' \n')
  sed -e "s#@DB_PORT@#$DB_PORT#g" -e "s#@MAIL_DIR@#$MAIL#g" -e "s#@TEMP_DIR@#$RUN/aspnet#g" \
      -e "s#@VALIDATION_KEY@#$vkey#g" -e "s#@DECRYPTION_KEY@#$dkey#g" "$ROOT/stubs/DotNetNuke/Site/web.config" >"$SITE/web.config"
  log "starting fastcgi-mono-server4 on 127.0.0.1:$FCGI_PORT"
  # Its own temp folder: ASP.NET under Mono compiles into $TMPDIR/<user>-temp-aspnet-0, shared by every site on the machine.
  mkdir -p "$RUN/tmp"
  ( cd "$SITE" && TMPDIR="$RUN/tmp" exec fastcgi-mono-server4 --applications=/:"$SITE" --socket=tcp:127.0.0.1:"$FCGI_PORT" \
      --logfile="$RUN/fastcgi.log" --loglevels=Standard </dev/null >"$RUN/fastcgi.out" 2>&1 ) &
  echo $! >"$RUN/fastcgi.pid"
  cat >"$RUN/nginx.conf" <<EOF
$( [ "$(id -u)" = 0 ] && echo "user root;" )
worker_processes 1;
daemon on;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 256; }
http {
  access_log $RUN/nginx-access.log;
  client_body_temp_path $RUN/nginx/body;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy;
  uwsgi_temp_path $RUN/nginx/uwsgi;
  scgi_temp_path $RUN/nginx/scgi;
  client_max_body_size 100m;
  fastcgi_read_timeout 300s;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    index Default.aspx;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_index Default.aspx;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF
  log "starting nginx on 127.0.0.1:$PORT"
  nginx -c "$RUN/nginx.conf" -p "$RUN" -e "$RUN/nginx-error.log" </dev/null || return 1
  # Wait until the application answers (its first request compiles the pages); a home page that answers
  # with an error is reported, and the site stays up for the tests of the other pages.
  local i code=000
  for i in $(seq 1 120); do
    code=$(curl -s -o /dev/null -w '%{http_code}' --max-time 60 "http://127.0.0.1:$PORT/Default.aspx" || true)
    case "$code" in 000|502|503|504) sleep 1 ;; *) break ;; esac
  done
  case "$code" in
    000|502|503|504) log "the site does not answer ($code); see $RUN/fastcgi.log"; return 1 ;;
    200) ;;
    *) log "WARNING: the home page answered $code; see $RUN/fastcgi.log" ;;
  esac
  log "site running at http://127.0.0.1:$PORT/ (mail goes to $MAIL)"
}

stop() {
  local f pid
  if [ -f "$RUN/s3rver.pid" ]; then
    pid=$(cat "$RUN/s3rver.pid"); kill "$pid" 2>/dev/null && log "stopped the S3 server"; rm -f "$RUN/s3rver.pid"
  fi
  if [ -f "$RUN/nginx.pid" ]; then
    pid=$(cat "$RUN/nginx.pid"); kill "$pid" 2>/dev/null && log "stopped nginx"; rm -f "$RUN/nginx.pid"
  fi
  if [ -f "$RUN/fastcgi.pid" ]; then
    pid=$(cat "$RUN/fastcgi.pid")
    # fastcgi-mono-server4 is a shell wrapper: end the mono process under it too.
    for f in $(pgrep -P "$pid" 2>/dev/null); do kill "$f" 2>/dev/null; done
    kill "$pid" 2>/dev/null && log "stopped fastcgi-mono-server4"; rm -f "$RUN/fastcgi.pid"
  fi
  if [ -f "$RUN/mysql.pid" ]; then
    pid=$(cat "$RUN/mysql.pid"); kill "$pid" 2>/dev/null && log "stopped MariaDB"
    for f in $(seq 1 30); do kill -0 "$pid" 2>/dev/null || break; sleep 1; done
    rm -f "$RUN/mysql.pid"
  fi
  return 0
}

run_tests() {
  local failed=0 p passed=0 fails=0 line
  export SITE_URL="http://127.0.0.1:$PORT/" DB_PORT
  for p in $(ls "$ROOT"/tests/*/*.csproj "$ROOT"/tests/*/*.vbproj 2>/dev/null | grep -v '/TestSupport/'); do
    log "testing ${p#$ROOT/}"
    # A project that the build step built is not built again (nothing new lands in the running site's bin).
    local nobuild=--no-build
    grep -q "$(basename "$p")" "$ROOT/Enterprise.sln" || nobuild=
    dotnet test "$p" -nologo $nobuild 2>&1 | tee "$RUN/test.out"
    [ "${PIPESTATUS[0]}" = 0 ] || failed=1
    line=$(grep -E 'Failed: +[0-9]+, Passed: +[0-9]+' "$RUN/test.out" | tail -1)
    [ -n "$line" ] || failed=1
    fails=$((fails + $(echo "$line" | sed -nE 's/.*Failed: +([0-9]+),.*/\1/p' | grep . || echo 0)))
    passed=$((passed + $(echo "$line" | sed -nE 's/.*Passed: +([0-9]+),.*/\1/p' | grep . || echo 0)))
  done
  echo "$passed passed, $fails failed"
  [ $fails = 0 ] || failed=1
  return $failed
}

# One compound command that ends with exit: bash reads no more of this file once it has run.
case "${1:-}" in
  build) build; exit $? ;;
  start) start; exit $? ;;
  stop) stop; exit $? ;;
  test)
    build || { log "build failed"; exit 1; }
    trap stop EXIT
    start || { log "start failed"; exit 1; }
    run_tests; rc=$?
    [ $rc = 0 ] && log "all tests passed" || log "some tests failed"
    exit $rc
    ;;
  *) echo "usage: $0 build|start|stop|test" >&2; exit 2 ;;
esac
exit 0
