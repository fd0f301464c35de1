#!/usr/bin/env bash
# Installs what a new machine lacks (as root), builds every project and runs every test.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || [ ! -e /usr/lib/apache2/modules/mod_mono.so ] || [ ! -e /usr/lib/libgdiplus.so ] || ! command -v mod-mono-server4 >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete libgdiplus apache2 libapache2-mod-mono mono-apache-server4
fi
export MONO_IOMAP=all
dotnet build stubs/SqlServer -c Release
dotnet build 001_Workflow/example
dotnet build 003_ScoilHelper/example
dotnet build 004_tabuladx/indexer -c Release
dotnet build 004_tabuladx/Site.csproj -c Release
status=0
for tests in 001_Workflow/tests 002_restartcassini/tests 003_ScoilHelper/tests 004_tabuladx/tests; do
    dotnet test "$tests" || status=1
done
exit $status
