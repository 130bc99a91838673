#!/usr/bin/env bash
# Lays out an install from the Release build, as the installer (005_CTUtils -i) lays it out:
#   bash layout.sh <install folder> <data folder>
# <install>/Bin gets the programs and CTGlobal.config (CogDataHome = <data>), <data>/Config the
# settings, <data>/Inst1|Inst2/Routines the routines the project builds.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
home=$(realpath -m "$1"); data=$(realpath -m "$2"); out=bin/Release/net48
mkdir -p "$home/Bin" "$data/Config"
for p in CTRServer/src/Inst1 CTRServer/src/Inst2 CyleRiaExample/src 003_CTMsgWorker/src; do cp -f "$root/$p/$out/"* "$home/Bin/"; done
for f in "$root"/005_CTUtils/src/Resources/*.config; do
  case "$(basename "$f")" in
    CTGlobal.config) sed "s#<CogDataHome></CogDataHome>#<CogDataHome>$data</CogDataHome>#" "$f" > "$home/Bin/CTGlobal.config" ;;
    *.dll.config) cp -f "$f" "$home/Bin/" ;;
    *) cp -f "$f" "$data/Config/" ;;
  esac
done
for inst in Inst1 Inst2; do
  mkdir -p "$data/$inst/Routines"
  cp -f "$root"/006_part/src/$out/ExportPDF.dll "$root"/008_part/src/$out/SearchFileContents.dll \
        "$root"/010_part/src/$out/HelloWorld.dll "$root"/010_part/src/$out/JScriptRuntime.dll "$root"/stubs/OfficeAutomation/$out/OfficeAutomation.dll \
        "$data/$inst/Routines/"
done
