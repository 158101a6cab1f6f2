#!/bin/bash
# Builds everything and runs every test under mono; ends with 'N passed, N failed'.
# Windows Forms needs a display: run it under xvfb-run -a (as .ci/run does).
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH"
dotnet build BRITEREX.slnx -nologo -v q
XUNIT=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472
passed=0 failed=0
for project in tests/*/; do
  name=$(basename "$project")
  # The runner sits beside the tests and the database files, so that Application.StartupPath
  # (the runner's folder) finds them as it finds them beside the programs.
  cp "$XUNIT"/xunit.console.exe* "$XUNIT"/xunit.runner.*.dll "$project/bin/"
  cp bin/*.mdb "$project/bin/" 2>/dev/null || true
  mono "$project/bin/xunit.console.exe" "$project/bin/$name.dll" -noappdomain -xml "$project/bin/results.xml" || true
  read p f < <(grep -o '<assembly [^>]*' "$project/bin/results.xml" | sed -E 's/.* passed="([0-9]+)" failed="([0-9]+)".*/\1 \2/')
  passed=$((passed + ${p:-0})) failed=$((failed + ${f:-1}))
done
echo "$passed passed, $failed failed"
[ "$failed" = 0 ]
