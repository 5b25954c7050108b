#!/bin/sh
# Starts GardeRio (005_GardeRio) with the installer stand-ins (stubs/Installers) laid where its
# settings look, in GARDERIO_HOME (default /tmp/garderio). Build first: dotnet build BackEnd.sln.
# Usage: stubs/Installers/garderio.sh [GardeRio switches]
set -e
root=$(cd "$(dirname "$0")/../.." && pwd)
home=${GARDERIO_HOME:-/tmp/garderio}
stub=$root/stubs/Installers/bin/Debug/net48/Installers.exe
mkdir -p "$home/MS_SQL_Server_2017/NativeClient/x64" "$home/system32" "$home/C:\\"
cp "$root"/005_GardeRio/src/bin/Debug/net48/* "$home/"
cp "$stub" "$home/MS_SQL_Server_2017/SQLEXPR_x64_JPN.exe"   # packed SQL Server setup
cp "$stub" "$home/NDP452-KB2901907-x86-x64-AllOS-ENU"        # .NET 4.5.2 installer (no .exe, as the setting names it)
cp "$stub" "$home/VeltaTixSetup.exe"                         # VeltaTix installer
cp "$stub" "$home/system32/cmd.exe"                          # %ComSpec%
cp "$stub" "$home/system32/msiexec.exe"
cp "$stub" "$home/system32/net.exe"                          # net start, for %ComSpec% /c net start
cp "$root/stubs/ServiceProcess/bin/Debug/net48/System.ServiceProcess.dll" "$home/system32/"   # the service stand-in net uses
touch "$home/MS_SQL_Server_2017/NativeClient/x64/sqlncli.msi"
# The folder named "C:\" above stands for the native-client start's working directory.
cd "$home"
export PROCESSOR_ARCHITECTURE=AMD64 MONO_REGISTRY_PATH="$home/registry" ComSpec="$home/system32/cmd.exe" \
       MONO_IOMAP=all INSTALLERS_LOG="$home/installers.log"
exec mono GardeRio.exe "$@"
