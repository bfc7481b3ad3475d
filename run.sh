#!/usr/bin/env bash
# Builds the program and the stand-ins in stubs/, then runs under Mono with them:
# "./run.sh" starts the program (under xvfb-run -a where there is no display), "./run.sh test" runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
make -s -C stubs
project=src
[ "${1:-}" != test ] || project=tests
dotnet build "$project" -nologo -v q
out=$project/bin/Debug/net48
cp stubs/libs2255.so stubs/Lanvovex2255.exe.config "$out/"
display=
if [ "$project" = tests ]; then
  packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
  set -- "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" "$out/Lanvovex2255.Tests.dll" -noshadow
  display="xvfb-run -a"
else
  set -- "$out/Lanvovex2255.exe"
  [ -n "${DISPLAY:-}" ] || display="xvfb-run -a"
fi
exec $display env LD_PRELOAD="$PWD/$out/libs2255.so" mono "$@"
