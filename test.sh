#!/usr/bin/env bash
# Installs what is missing, starts PostgreSQL and the SQL Server stand-in on a fresh test database,
# builds src/ and stubs/, runs all tests, stops what it started. Exits non-zero on a failure.
set -u
. "$(dirname "$0")/services.sh"
cd "$ROOT"
trap stop_all EXIT
need web && start_pg && build && make_db achievements_test fresh && start_tds achievements_test && start_web || exit 1
out=$(mktemp)
dotnet test tests/Achievements.Tests/Achievements.Tests.vbproj -nologo 2>&1 | grep -v 'warning BC' | tee "$out"
rc=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$out" | grep -oE '[0-9]+' | tail -1)
failed=$(grep -oE 'Failed: +[0-9]+' "$out" | grep -oE '[0-9]+' | tail -1)
echo "${passed:-0} passed, ${failed:-0} failed"
rm -f "$out"
[ "$rc" -eq 0 ] && [ "${failed:-0}" -eq 0 ] && [ -n "${passed:-}" ]
