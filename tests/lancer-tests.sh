#!/usr/bin/env bash
# Construit le programme et ses tests, puis les exécute sous Mono et Xvfb dans un HOME temporaire
# (les fichiers de licence, de SIRET et de conditions de l'utilisateur restent intacts).
set -eo pipefail
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth >/dev/null
fi
dotnet build tests/Tests.vbproj -nologo -v q
runner="$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe"
home_test="$(mktemp -d)"
# Xvfb choisit lui-même un numéro d'écran libre et l'écrit dans le fichier.
Xvfb -displayfd 3 -ac -nolisten tcp -screen 0 1280x1024x24 3>"$home_test/ecran" >/dev/null 2>&1 &
xvfb=$!
trap 'kill $xvfb; rm -rf "$home_test"' EXIT
while [ ! -s "$home_test/ecran" ]; do sleep 0.2; done
env -u XDG_DATA_HOME -u XDG_CONFIG_HOME HOME="$home_test" MONO_IOMAP=all DISPLAY=":$(cat "$home_test/ecran")" \
    mono "$runner" tests/bin/Debug/Tests.dll -parallel none -noshadow "$@"
