#!/usr/bin/env bash
# Starts the updater as its users would, against the stand-ins in stubs/: builds, sets up the engine's
# install in a fresh temp folder (registry included), serves stubs/site as the vendor's site on a
# loopback port (SITE_PORT, default 18080) through http_proxy, and stops the site when the program ends.
set -eu
cd "$(dirname "$0")/.."
for project in src/DTalkerDictUpdate.vbproj stubs/Site stubs/EngineInstall; do
  dotnet build "$project" -nologo -v q >/dev/null
done
port=${SITE_PORT:-18080}
work=$(mktemp -d)
export MONO_IOMAP=all MONO_REGISTRY_PATH="$work/registry" HOME="$work/home" TMPDIR="$work" http_proxy="http://127.0.0.1:$port/"
mono stubs/EngineInstall/bin/Debug/net48/EngineInstall.exe "$work" >/dev/null
mono stubs/Site/bin/Debug/net48/Site.exe stubs/site "$port" &
site=$!
trap 'kill $site' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
mono src/bin/Debug/net48/DTalkerDictUpdate.exe
