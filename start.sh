#!/bin/bash
# Builds the host example (stubs/OfficeHost) and an add-in, then runs the add-in in it under Mono:
#   bash start.sh DalvaNia|IxdeNia [--host Outlook|Word|Excel|PowerPoint] [--open <file>]... [control]...
# DalvaNia runs in Outlook; IxdeNia in Word unless --host says Excel or PowerPoint. Each control named
# (ribbon Id, IdMso, caption or shortcut such as F12) is pressed once the add-in has started.
cd "$(dirname "$0")" || exit 1
case "$1" in
  DalvaNia) proj=010_DalvaNia/src/DalvaNia.vbproj; host=Outlook ;;
  IxdeNia)  proj=017_IxdeNia/src/IxdeNia.vbproj;  host=Word ;;
  *) echo "usage: bash start.sh DalvaNia|IxdeNia [--host Outlook|Word|Excel|PowerPoint] [--open <file>]... [control]..."; exit 2 ;;
esac
name=$1; shift
for a in "$@"; do [ "$a" = "--host" ] && host=; done

if ! dotnet build stubs/OfficeHost/OfficeHost.vbproj -nologo -v q > /tmp/start-officehost-build.log 2>&1; then
  grep -E " error " /tmp/start-officehost-build.log | sort -u | head -20
  echo "start.sh: the host example (stubs/OfficeHost) does not build; see /tmp/start-officehost-build.log"; exit 1
fi
outdir=$(dirname "$proj")/bin/Debug
log=/tmp/start-$name-build.log
if ! dotnet build "$proj" -nologo -v q > "$log" 2>&1 || [ ! -f "$outdir/$name.dll" ]; then
  echo "start.sh: the $name add-in ($proj) is not built: its build fails with $(grep -cE ' error ' "$log") error lines (see $log)."
  echo "start.sh: it builds only once the parts it depends on build; the host example itself works (stubs/OfficeHost)."
  exit 1
fi
export MONO_IOMAP=all
# On the user's display when there is one, so that the add-in's dialogs can be answered; else under Xvfb.
run=(mono stubs/OfficeHost/bin/Debug/OfficeHost.exe "$name.AddinModule" --dir "$outdir" ${host:+--host $host} "$@")
[ -n "$DISPLAY" ] && exec "${run[@]}"
command -v xvfb-run > /dev/null || { echo "start.sh: xvfb-run is missing (apt-get install xvfb)"; exit 1; }
exec xvfb-run -a "${run[@]}"
