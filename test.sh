#!/usr/bin/env bash
# Builds every part, its example and its tests, then runs the tests under Mono.
# Starts the entreservice stand-in for 001's tests (port 8182, as their App.config says, user
# farmer:secret) and stops it at the end. Prints one closing line: "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
service=$(mktemp -d)
echo "farmer:secret" > "$service/users.txt"
python3 stubs/entreservice/entreservice.py 8182 "$service" & service_pid=$!
trap 'kill $service_pid; rm -rf "$service"' EXIT
examples="001_ClassLibrary1/example 002_DallerexDesktopSqlCe/example 003_CaldeTro/example"
tests="001_ClassLibrary1/tests 002_DallerexDesktopSqlCe/tests 003_CaldeTro/tests"
status=0
for p in $examples; do dotnet build "$p" -nologo -v q || status=1; done
passed=0; failed=0
for p in $tests; do
  out=$(dotnet test "$p" -nologo 2>&1); rc=$?
  echo "$out"
  line=$(echo "$out" | grep -E 'Failed: +[0-9]+, Passed: +[0-9]+' | tail -n 1)
  f=$(echo "$line" | sed -E 's/.*Failed: +([0-9]+).*/\1/'); p2=$(echo "$line" | sed -E 's/.*Passed: +([0-9]+).*/\1/')
  [ -n "$line" ] && { failed=$((failed + f)); passed=$((passed + p2)); }
  [ $rc -eq 0 ] && [ -n "$line" ] || status=1
done
echo "$passed passed, $failed failed"
exit $status
