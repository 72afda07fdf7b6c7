#!/usr/bin/env bash
# Builds the whole solution and runs every test project under Xvfb (the README's one command).
set -uo pipefail
cd "$(dirname "$0")"
export MSBUILDDISABLENODEREUSE=1 UseSharedCompilation=false DOTNET_CLI_USE_MSBUILD_SERVER=0 DOTNET_NOLOGO=1
export MONO_ENV_OPTIONS=--debug MONO_IOMAP=all
dotnet build All.sln -nologo -v:m || { echo "0 passed, 1 failed"; exit 1; }
log=$(mktemp)
timeout 1800 xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test All.sln --no-build -nologo -- xUnit.ShadowCopy=false 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
awk '/(Passed|Failed)! +- Failed:/ { gsub(",", ""); for (i=1;i<=NF;i++) { if ($i=="Failed:") f+=$(i+1); if ($i=="Passed:") p+=$(i+1); if ($i=="Skipped:") s+=$(i+1) } }
     END { printf "%d passed, %d failed, %d skipped\n", p, f, s; if (p+f==0 || f>0) exit 1 }' "$log" || rc=1
rm -f "$log"
exit $rc
