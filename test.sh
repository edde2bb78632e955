#!/usr/bin/env bash
# Test command: starts the site with start.sh in the background, runs the xunit tests in tests/
# against it over HTTP, then stops what it started and returns the tests' result.
set -u
cd "$(dirname "$0")"
log=/tmp/weblog-start.log
pg_was_online=$(pg_lsclusters -h 2>/dev/null | awk '$4 == "online"')
setsid ./start.sh > "$log" 2>&1 &
server=$!
until grep -q '^Site: ' "$log" && curl -sf -o /dev/null "http://127.0.0.1:${PORT:-8080}/default.aspx"; do
    if ! kill -0 $server 2>/dev/null; then cat "$log"; echo "start.sh failed"; exit 1; fi
    sleep 2
done
dotnet test tests/Project04.Tests.vbproj
result=$?
kill -TERM -- -$server
wait $server
[ -n "$pg_was_online" ] || pg_ctlcluster $(pg_lsclusters -h | awk 'NR==1 {print $1 " " $2}') stop
exit $result
