#!/usr/bin/env bash
# Builds, makes a fresh notifier database from 005's schema with the SQL Server stand-in, and runs the example.
set -euo pipefail
root=$(cd "$(dirname "$0")/../.." && pwd)
dotnet build "$root/ProofsAndAlgorithms.slnx" -nologo -v q >/dev/null
rm -rf /tmp/notifier-example && mkdir -p /tmp/notifier-example/mail
mono "$root/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe" /tmp/notifier-example/notifier.db "$root/005_BRALEVONotifier/src/Schema.sql"
mono "$root/005_BRALEVONotifier/example/bin/Debug/net48/NotifierExample.exe"
