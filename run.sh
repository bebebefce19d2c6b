#!/bin/bash
# Builds the site and serves src/ with fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT until
# Ctrl-C. "run.sh test" serves a fresh copy of the site on its own ports, runs tests/ against it
# and ends with the tests' status. Both servers stop when this script ends.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj -nologo -v q
run=$(mktemp -d)
SITE=$PWD/src PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000}
if [ "$1" = test ]; then
  SITE=$run/site PORT=${TEST_PORT:-18080} FCGI_PORT=${TEST_FCGI_PORT:-19000}
  cp -r src "$SITE" && rm -rf "$SITE/voting.mdb" "$SITE/candidate_images"
fi
[ -f "$SITE/voting.mdb" ] || sqlite3 "$SITE/voting.mdb" < src/voting.sql
mkdir -p "$SITE/candidate_images"
sed -e "s|@SITE@|$SITE|; s|@PORT@|$PORT|; s|@FCGI_PORT@|$FCGI_PORT|" nginx.conf > "$run/nginx.conf"
PATH=$PWD/stubs:$PATH fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$FCGI_PORT > "$run/fastcgi.log" 2>&1 &
fcgi=$!
nginx -p "$run" -c "$run/nginx.conf" -e "$run/error.log" &
ngx=$!
trap exit INT TERM
trap 'kill $fcgi $ngx 2>/dev/null; wait; rm -rf "$run"' EXIT
for i in {1..60}; do (exec 3<>/dev/tcp/127.0.0.1/$FCGI_PORT) 2>/dev/null && break; sleep 1; done
echo "http://127.0.0.1:$PORT/add_edit_candidate.aspx"
if [ "$1" = test ]; then
  SITE_URL=http://127.0.0.1:$PORT/ SITE_DB=$SITE/voting.mdb dotnet test tests
else
  wait $fcgi
fi
