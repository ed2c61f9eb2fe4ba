#!/usr/bin/env bash
# The one build entry of the repository.
#   ./build.sh          builds everything into out/
#   ./build.sh test     builds, then runs every test
#   ./build.sh quanovo  builds, then starts QuanoVo under Mono (Xvfb when there is no display)
#   ./build.sh pwsh     builds, then starts PowerShell 7 with the module imported
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
OUT=$ROOT/out
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
MODULE_PROJ=004_EvteToVimAutomationViCoreCmdlets/EvteTo.VimAutomation.ViCore.Cmdlets.csproj

build() {
    mkdir -p "$OUT"
    dotnet build 003_QuanoVo/src/QuanoVo.vbproj -c Release -o "$OUT/quanovo" -nologo -v q
    if [ -d stubs/native ]; then
        for lib in kernel32 shell32; do
            gcc -shared -fPIC -O2 -o "$OUT/quanovo/lib$lib.so" "stubs/native/$lib.c"
        done
    fi
    if [ -f stubs/schtasks/schtasks ]; then
        mkdir -p "$OUT/schtasks"
        for name in schtasks.exe '\schtasks.exe' SCHTASKS.exe '\SCHTASKS.exe'; do
            ln -sf "$ROOT/stubs/schtasks/schtasks" "$OUT/schtasks/$name"
        done
    fi
    if [ -f "$MODULE_PROJ" ]; then
        dotnet build "$MODULE_PROJ" -c Release -o "$OUT/module" -nologo -v q
    fi
}

start_db() {
    if [ -f stubs/crm/db.sh ]; then
        # shellcheck source=/dev/null
        . stubs/crm/db.sh
        start_crm_db
    fi
}

xrun() {
    if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a -s "-screen 0 1280x1024x24" "$@"; fi
}

case "${1:-build}" in
    build)
        build ;;
    test)
        build
        start_db
        status=0
        if [ -d 003_QuanoVo/tests ]; then
            dotnet build 003_QuanoVo/tests/QuanoVo.Tests.vbproj -c Release -o "$OUT/quanovo-tests" -nologo -v q
            cp "$OUT"/quanovo/lib*.so "$OUT/quanovo-tests/" 2>/dev/null || true
            # The runner takes the program's policy for exceptions on the finalizer thread (see App.config).
            runner="$OUT/xunit-runner"
            cp -r ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/. "$runner"
            sed -i 's|<runtime>|&<legacyUnhandledExceptionPolicy enabled="1" />|' "$runner/xunit.console.exe.config"
            (cd "$OUT/quanovo-tests" && PATH="$OUT/schtasks:$PATH" xrun mono "$runner/xunit.console.exe" QuanoVo.Tests.exe -parallel none -noshadow) || status=1
        fi
        if [ -d tests/EvteTo.VimAutomation.Tests ]; then
            dotnet test tests/EvteTo.VimAutomation.Tests -c Release -nologo || status=1
        fi
        exit $status ;;
    quanovo)
        build
        start_db
        cd "$OUT/quanovo"
        PATH="$OUT/schtasks:$PATH" xrun mono QuanoVo.exe "${@:2}" ;;
    pwsh)
        build
        if [ ! -x "$OUT/tools/pwsh" ]; then
            dotnet tool install PowerShell --version 7.6.10 --tool-path "$OUT/tools"
        fi
        "$OUT/tools/pwsh" -NoExit -Command "Import-Module '$OUT/module/EvteTo.VimAutomation.ViCore.Cmdlets.dll'" ;;
    *)
        echo "usage: ./build.sh [test|quanovo|pwsh]" >&2; exit 2 ;;
esac
