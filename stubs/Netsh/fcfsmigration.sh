#!/bin/sh
# Starts FcFsMigration (002_FcFsMigration) as shipped, beside GardeRio.exe, with the stand-ins laid
# in FCFS_HOME (default /tmp/fcfsmigration): GardeRio's installer stand-ins (stubs/Installers), the
# SQL Server bootstrap setup.exe of version 15.0, and netsh (stubs/Netsh) on PATH. The service
# manager and WMI stand-ins read BACKEND_SERVICES (see README). Build first: dotnet build BackEnd.sln.
# Usage: stubs/Netsh/fcfsmigration.sh
set -e
root=$(cd "$(dirname "$0")/../.." && pwd)
home=${FCFS_HOME:-/tmp/fcfsmigration}
stub=$root/stubs/Installers/bin/Debug/net48/Installers.exe
bootstrap="$home/Microsoft SQL Server/150/Setup Bootstrap/SQLServer2019"
mkdir -p "$home/MS_SQL_Server_2017" "$home/bin" "$bootstrap"
cp "$root"/005_GardeRio/src/bin/Debug/net48/* "$home/"
cp "$root"/002_FcFsMigration/src/bin/Debug/net48/*.dll "$root"/002_FcFsMigration/src/bin/Debug/net48/FcFsMigration.exe "$home/"
[ -f "$home/FcFsMigration.exe.config" ] || cp "$root"/002_FcFsMigration/src/bin/Debug/net48/FcFsMigration.exe.config "$home/"
cp "$stub" "$home/MS_SQL_Server_2017/SQLEXPR_x64_JPN.exe"   # GardeRio's packed SQL Server setup
cp "$stub" "$bootstrap/setup.exe"                            # the installed server's bootstrap setup
cp "$root/stubs/Netsh/bin/Debug/net48/netsh" "$home/bin/netsh"
chmod +x "$bootstrap/setup.exe" "$home/bin/netsh"
cd "$home"
export MONO_REGISTRY_PATH="$home/registry" MONO_IOMAP=all INSTALLERS_LOG="$home/installers.log" \
       NETSH_RULES_FILE="$home/firewall-rules.txt" PATH="$home/bin:$PATH"
exec mono FcFsMigration.exe "$@"
