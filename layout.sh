#!/usr/bin/env bash
# Installs from the Release build as the setup program does: the programs go into <install>/Bin,
# then its custom install action, CTUtils -i, lays out the data tree (under the machine's common
# application data: /usr/share/Obvezo under Mono), extracts the settings and routines and sets up
# groups, key container and permissions through the Windows tools' stand-ins (SystemRoot).
#   bash layout.sh <install folder>
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
home=$(realpath -m "$1"); out=bin/Release/net48
export CTSIPC_HOME="$home" SystemRoot="${SystemRoot:-$root/stubs/WindowsTools/$out/SystemRoot}" MONO_IOMAP=all
mkdir -p "$home/Bin"
for p in CTRServer/src/Inst1 CTRServer/src/Inst2 CTDsktpInteract/src CyleRiaExample/src 003_CTMsgWorker/src 012_VelreMex/src 005_CTUtils/src 002_CTConsole/src; do cp -f "$root/$p/$out/"* "$home/Bin/"; done
cp -f "$root"/010_part/src/$out/{HelloWorld,JScriptRuntime}.dll "$root"/013_part/src/$out/TickerOnNewReq.dll \
      "$root"/stubs/OfficeAutomation/$out/OfficeAutomation.dll "$root"/005_CTUtils/src/Resources/CyleRia.dll.config "$home/Bin/"
# The out-of-process COM servers are not built here: their registration stand-in takes their place.
for com in CTOutProcCOMInst1 CTOutProcCOMInst2; do cp -f "$root/stubs/WindowsTools/$out/WindowsTools.exe" "$home/Bin/$com.exe"; done
(cd "$home/Bin" && mono CTUtils.exe -i)
data=$(sed -n 's#.*<CogDataHome>\(.*\)</CogDataHome>.*#\1#p' "$home/Bin/CTGlobal.config")
cp -f "$root/012_VelreMex/src/Vehicle.config" "$data/Config/"
for dir in Inst1/Routines Inst2/Routines Development/Bin; do cp -f "$home/Bin/HelloWorld.dll" "$data/$dir/"; done
