#!/bin/bash
# ./run.sh start: serves the admin page (SQL Server stand-in, fastcgi-mono-server4, nginx).
# ./run.sh test: builds, starts them on fresh databases, runs every test and stops them.
set -e
cd "$(dirname "$0")"
mkdir -p .run
pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
serve() {
  dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$1" ".run/$2" > ".run/sqlserver-$1.log" 2>&1 & pids+=($!)
}
wait_for() {
  for i in $(seq 60); do (exec 3<> "/dev/tcp/127.0.0.1/$1") 2> /dev/null && return; sleep 1; done
  echo "nothing listens on port $1" >&2; return 1
}
start() {
  serve 1433 "$1"
  fastcgi-mono-server4 /applications=/:"$PWD/001_AspNetForumsAdmin/src" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 & pids+=($!)
  nginx -p "$PWD/" -c nginx.conf & pids+=($!)
  for port in 1433 9000 8080; do wait_for $port; done
}
dotnet build Backend.slnx
case "$1" in
  start)
    start forums.db
    echo "http://127.0.0.1:8080/MemberConfiguration.aspx"
    wait ;;
  test)
    rm -f .run/test.db .run/provider.db
    serve 1434 provider.db
    start test.db
    wait_for 1434
    dotnet test Backend.slnx --no-build ;;
  *) echo "usage: ./run.sh start|test" >&2; exit 2 ;;
esac
