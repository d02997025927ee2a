#!/usr/bin/env bash
# Installs what is missing, builds src/ and stubs/, and runs all tests. Exits non-zero on a failure.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
if ! command -v mono >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete >/dev/null || exit 1
fi
dotnet build src/Achievements.vbproj -nologo -v q || exit 1
out=$(mktemp)
dotnet test tests/Achievements.Tests/Achievements.Tests.vbproj -nologo 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$out" | grep -oE '[0-9]+' | tail -1)
failed=$(grep -oE 'Failed: +[0-9]+' "$out" | grep -oE '[0-9]+' | tail -1)
echo "${passed:-0} passed, ${failed:-0} failed"
rm -f "$out"
[ "$rc" -eq 0 ] && [ "${failed:-0}" -eq 0 ] && [ -n "${passed:-}" ]
