#!/usr/bin/env bash
# The lab's commands (README.md): bash lab.sh test | start | server [PORT] | example [URL]
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

# Installs what is missing and starts PostgreSQL with the lab's database, loaded where it is missing
# (anew with "fresh").
prepare() {
    local missing="" package
    for package in mono-complete xvfb postgresql; do
        dpkg -s $package >/dev/null 2>&1 || missing="$missing $package"
    done
    if [ -n "$missing" ]; then
        apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
    fi
    local cluster
    cluster=$(pg_lsclusters -h | awk 'NR == 1 {print $1, $2}')
    pg_ctlcluster $cluster status >/dev/null || pg_ctlcluster $cluster start
    su postgres -c "createuser -s $(id -un)" 2>/dev/null || true
    if [ "${1:-}" = fresh ]; then dropdb --force --if-exists WebLabServicesLS; fi
    if ! psql -d WebLabServicesLS -c '' 2>/dev/null; then
        createdb WebLabServicesLS
        psql -q -v ON_ERROR_STOP=1 -d WebLabServicesLS -v routine_url="$PWD/experiment_engine/lab/FrequencyResponse.xml" \
            -f experiment_engine/lab/WebLabServicesLS.sql
    fi
}

build() {
    dotnet build -nologo -v q "$1"
}

case "${1:-}" in
    test)
        prepare fresh
        build tests/Tests.vbproj
        build LabServerAPI/example/Example.vbproj
        xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe tests/bin/Debug/net48/Tests.dll ;;
    start)
        prepare
        build experiment_engine/src/experimentengine.vbproj
        engine=experiment_engine/src/bin/Debug/net48/experimentengine.exe
        if [ -n "${DISPLAY:-}" ]; then exec mono $engine; else exec xvfb-run -a mono $engine; fi ;;
    server)
        prepare
        build stubs/LabServer/LabServer.vbproj
        exec mono stubs/LabServer/bin/Debug/net48/LabServer.exe "${2:-8081}" ;;
    example)
        prepare
        build LabServerAPI/example/Example.vbproj
        exec mono LabServerAPI/example/bin/Debug/net48/Example.exe "${2:-http://127.0.0.1:8081/}" ;;
    *)
        echo "usage: bash lab.sh test | start | server [PORT] | example [URL]" >&2
        exit 2 ;;
esac
