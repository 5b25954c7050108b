#!/bin/sh
# Starts FcFsMigration (002_FcFsMigration) as shipped, beside GardeRio.exe, with the stand-ins laid
# in FCFS_HOME (default /tmp/fcfsmigration): GardeRio's installer stand-ins (stubs/Installers), the
# SQL Server bootstrap setup.exe of the running server's version (FCFS_SQL_VERSION, default 15.0,
# as the SQL Server stand-in's --version), and netsh (stubs/Netsh), msiexec and Dism.exe
# (stubs/WindowsSetup) on PATH. The service manager and WMI stand-ins read BACKEND_SERVICES, the
# IIS stand-in BACKEND_IIS (see README). Build first: dotnet build BackEnd.sln.
# Usage: stubs/Netsh/fcfsmigration.sh
set -e
root=$(cd "$(dirname "$0")/../.." && pwd)
home=${FCFS_HOME:-/tmp/fcfsmigration}
stub=$root/stubs/Installers/bin/Debug/net48/Installers.exe
version=$(echo "${FCFS_SQL_VERSION:-15.0}" | cut -d. -f1,2 | tr -d .)
# The program looks for "Microsoft SQL Server\<major><minor>\Setup Bootstrap" under the working
# directory (Program Files is ""), a name Mono takes literally, and starts setup.exe through it
# reading the backslashes as separators: the folder is laid under both.
bootstrap="$home/Microsoft SQL Server\\$version\\Setup Bootstrap/SQLServer$version"
mkdir -p "$home/MS_SQL_Server_2017" "$home/bin" "$bootstrap" "$home/Microsoft SQL Server/$version"
ln -sfn "$home/Microsoft SQL Server\\$version\\Setup Bootstrap" "$home/Microsoft SQL Server/$version/Setup Bootstrap"
cp "$root"/005_GardeRio/src/bin/Debug/net48/* "$home/"
cp "$root"/002_FcFsMigration/src/bin/Debug/net48/*.dll "$root"/002_FcFsMigration/src/bin/Debug/net48/FcFsMigration.exe "$home/"
# msiexec and Dism.exe (stubs/WindowsSetup), which FcpAspUpgradeCommand starts by name from PATH.
cp "$root"/002_FcFsMigration/src/bin/Debug/net48/msiexec "$root"/002_FcFsMigration/src/bin/Debug/net48/Dism.exe "$home/bin/"
[ -f "$home/FcFsMigration.exe.config" ] || cp "$root"/002_FcFsMigration/src/bin/Debug/net48/FcFsMigration.exe.config "$home/"
cp "$stub" "$home/MS_SQL_Server_2017/SQLEXPR_x64_JPN.exe"   # GardeRio's packed SQL Server setup
# The rest of GardeRio's installers, as stubs/Installers/garderio.sh lays them, for its install run.
mkdir -p "$home/MS_SQL_Server_2017/NativeClient/x64" "$home/system32" "$home/C:\\"
cp "$stub" "$home/NDP452-KB2901907-x86-x64-AllOS-ENU"
cp "$stub" "$home/system32/cmd.exe"
cp "$stub" "$home/system32/msiexec.exe"
cp "$stub" "$home/system32/net.exe"
touch "$home/MS_SQL_Server_2017/NativeClient/x64/sqlncli.msi"
cp "$stub" "$bootstrap/setup.exe"                            # the installed server's bootstrap setup
cp "$home/System.ServiceProcess.dll" "$bootstrap/"           # its uninstall stops the service
cp "$home/System.ServiceProcess.dll" "$home/system32/"       # net start uses it
cp "$root/stubs/Netsh/bin/Debug/net48/netsh" "$home/bin/netsh"
chmod +x "$bootstrap/setup.exe" "$home/bin/netsh"
# ProgramFileStoreCommand's "C:\VeltaTixVer<major>*" folders lie in the folder named "C:\"; under
# MONO_IOMAP=all the copy's destination reads "C:/...", which this link leads back there.
[ -e "$home/C:" ] || ln -s 'C:\' "$home/C:"
# The RunOnce key Windows always has (a restart registers the tool there); Mono keeps HKCU in
# ~/.mono/registry, whatever MONO_REGISTRY_PATH says.
mkdir -p "$HOME/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/runonce"
cd "$home"
export PROCESSOR_ARCHITECTURE=AMD64 ComSpec="$home/system32/cmd.exe" MONO_REGISTRY_PATH="$home/registry" MONO_IOMAP=all INSTALLERS_LOG="$home/installers.log" \
       NETSH_RULES_FILE="$home/firewall-rules.txt" PATH="$home/bin:$PATH"
exec mono FcFsMigration.exe "$@"
