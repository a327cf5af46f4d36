#!/usr/bin/env bash
# Starts the PlantControlSystemPOS stand-in (Program.vb beside this file, built first) under that
# process name; Enter ends it. Mono names another process after the file that it runs
# (/proc/<pid>/exe), and for `mono PlantControlSystemPOS.exe` that is mono-sgen, so the stand-in
# runs through a copy of Mono's runtime named PlantControlSystemPOS.
set -eu
bin=$(cd "$(dirname "$0")" && pwd)/bin/Debug/net48
[ -x "$bin/PlantControlSystemPOS" ] || cp "$(readlink -f "$(command -v mono)")" "$bin/PlantControlSystemPOS"
exec "$bin/PlantControlSystemPOS" "$bin/PlantControlSystemPOS.exe"
