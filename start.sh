#!/usr/bin/env bash
# Runs the updater against the stand-in site (stubs/site) from a scratch install folder, under Mono.
set -eu
cd "$(dirname "$0")"
port=${PORT:-8765}
dotnet build src/TCVupdater.vbproj
dotnet build stubs/viewer/Viewer.vbproj
cp "stubs/viewer/bin/Debug/net48/TeslaCam Viewer II.exe" stubs/site/Updater/
app=$(mktemp -d)/app
mkdir "$app"
cp src/bin/Debug/net48/* "$app"
sed -i "s|<value>.*</value>|<value>http://127.0.0.1:$port/</value>|" "$app/TCVupdater.exe.config"
echo "Install folder: $app"
python3 -m http.server "$port" --bind 127.0.0.1 --directory stubs/site &
site=$!
trap 'kill $site' EXIT
sleep 1
MONO_IOMAP=all mono "$app/TCVupdater.exe"
