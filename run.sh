#!/usr/bin/env bash
# Builds 我帮开票 and its updater into out/ and runs them under Mono with their stand-ins (stubs/).
#   ./run.sh test     build everything and run all tests (C# and VB), then print "N passed, N failed"
#   ./run.sh start    start the stand-in web service, the ActiveMQ broker and 我帮开票
#   ./run.sh update   start the updater, Update.exe, in out/
# Without a DISPLAY an Xvfb display with a window manager (openbox) is started. Mono finds the Win32 stand-in (stubs/win32) beside
# the programs; for "KERNEL32.DLL", which Mono maps to the process itself, it is preloaded.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
out=$here/out
export MONO_IOMAP=all LANG=C.UTF-8 LC_ALL=C.UTF-8

build() {
    dotnet build -nologo -v q "$here/001_zhfwpt/tests/zhfwpt.Tests.csproj"
    dotnet build -nologo -v q "$here/002_Update/tests/Update.Tests.vbproj"
    dotnet build -nologo -v q "$here/stubs/YYWebServer/YYWebServer.csproj" -o "$out/yyws"
    gcc -shared -fPIC -O2 -o "$out/libkernel32.so" "$here/stubs/win32/win32.c"
    cp "$out/libkernel32.so" "$out/libuser32.so"
}

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

wait_port() {
    for _ in $(seq 100); do listening "$1" && return 0; sleep 0.2; done
    echo "nothing listens on port $1" >&2; return 1
}

display() {
    if [ -z "${DISPLAY:-}" ]; then
        Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
        export DISPLAY=:99
        sleep 1
        openbox >/dev/null 2>&1 &
    fi
}

# The real ActiveMQ broker with stubs/activemq/activemq.xml: STOMP on 61616, OpenWire on 61617.
broker() {
    listening 61616 && return 0
    local d; d=$(mktemp -d)
    ACTIVEMQ_USER=$(whoami) ACTIVEMQ_PIDFILE=$d/activemq.pid ACTIVEMQ_DATA=$d/data ACTIVEMQ_TMP=$d/tmp \
        activemq start "xbean:file:$here/stubs/activemq/activemq.xml" >/dev/null
    wait_port 61616
}

# The stand-in web service on 8085, answering from stubs/YYWebServer/data.xml.
server() {
    listening 8085 && return 0
    mono "$out/yyws/YYWebServer.exe" 8085 "$here/stubs/YYWebServer/data.xml" >"$out/yyws/server.log" 2>&1 &
    wait_port 8085
}

# Runs one test assembly with the xUnit console runner under Mono, from a copy beside the tests so
# that the tests' config is the runner's own (Mono's config system breaks in the runner's own
# AppDomain once System.Web.Services reads its section) and StartupPath is the tests' folder.
run_tests() {
    local bin=$1 dll=$2 runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472
    rm -f "$bin/results.xml"
    cp "$runner"/xunit.console.exe "$runner"/xunit.runner.*.dll "$bin/"
    cp "$bin/$dll.config" "$bin/xunit.console.exe.config" 2>/dev/null || true
    (cd "$bin" && LD_PRELOAD=$out/libkernel32.so LD_LIBRARY_PATH=$out timeout 1200 mono xunit.console.exe "$dll" -noappdomain -xml results.xml) || true
}

case "${1:-}" in
    test)
        build
        display
        broker
        run_tests "$here/001_zhfwpt/tests/bin/Debug/net48" zhfwpt.Tests.dll
        run_tests "$here/002_Update/tests/bin/Debug/net48" Update.Tests.dll
        python3 - "$here"/00*/tests/bin/Debug/net48/results.xml <<'PY'
import sys, xml.etree.ElementTree as ET
a = [ET.parse(p).getroot().find('assembly') for p in sys.argv[1:]]
passed, failed = (sum(int(x.get(k)) for x in a) for k in ('passed', 'failed'))
failed += sum(int(x.get('errors', 0)) for x in a)
print(f'{passed} passed, {failed} failed')
sys.exit(1 if failed or len(a) < 2 else 0)
PY
        ;;
    start)
        build
        display
        broker
        server
        cd "$out" && LD_PRELOAD=$out/libkernel32.so exec mono 我帮开票.exe ;;
    update)
        display
        cd "$out" && LD_PRELOAD=$out/libkernel32.so exec mono Update.exe ;;
    *)
        sed -n '2,6p' "$0"; exit 2 ;;
esac
