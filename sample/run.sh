#!/usr/bin/env bash
# Builds CalESUM, copies the sample project to a fresh temp folder, writes Cal_Joken.dat beside the
# built exe with that folder filled in for @PROJECT@, runs both cases with DBF 1 and prints where
# the results are. Needs a display: start it as `xvfb-run -a sample/run.sh` where there is none.
set -euo pipefail
repo="$(cd "$(dirname "$0")/.." && pwd)"
dotnet build "$repo/src/CalESUM.vbproj" -nologo -v q >&2
bin="$repo/src/bin/Debug/net48"
proj="$(mktemp -d "${TMPDIR:-/tmp}/esum_sample.XXXXXX")/"
cp "$repo"/sample/*.dat "$proj"
rm "$proj/Cal_Joken.dat"
sed "s|@PROJECT@|$proj|" "$repo/sample/Cal_Joken.dat" > "$bin/Cal_Joken.dat"
rm -f "$bin"/Err_*.txt "$bin/Quit_ESUM.dat"
(cd "$bin" && MONO_IOMAP=all mono CalESUM.exe "1,")
cat "$bin"/Err_*.txt 2>/dev/null >&2 && exit 1
echo "results: $proj"
