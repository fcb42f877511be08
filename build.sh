#!/usr/bin/env bash
# Builds the kernel32 stand-in, the site (with the ERP objects stand-in) into src/bin, and the SQL Server stand-in.
set -e
root=$(cd "$(dirname "$0")" && pwd)
gcc -shared -fPIC -O2 -o "$root/stubs/kernel32/libkernel32.so" "$root/stubs/kernel32/kernel32.c"
dotnet build "$root/src/LogoDepoTransfer.vbproj" -nologo -v q
dotnet build "$root/stubs/sqlserver/SqlServerStandIn.vbproj" -nologo -v q -o "$root/stubs/sqlserver/bin/out"
