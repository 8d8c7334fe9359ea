#!/usr/bin/env bash
# Installs what is missing, builds Enterprise.sln and runs tests/Enterprise.Tests under Mono.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
office=()
command -v soffice >/dev/null || office+=(libreoffice-writer libreoffice-calc libreoffice-impress)
# tesseract with its English data, which the KHOCR stand-in hands recognition on to.
tesseract --list-langs 2>/dev/null | grep -qx eng || office+=(tesseract-ocr tesseract-ocr-eng)
if [ ${#need[@]} -gt 0 ] || [ ${#office[@]} -gt 0 ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq || { echo "0 passed, 1 failed"; exit 1; }
  if [ ${#need[@]} -gt 0 ]; then apt-get install -y -qq "${need[@]}" >/dev/null || { echo "0 passed, 1 failed"; exit 1; }; fi
  if [ ${#office[@]} -gt 0 ]; then apt-get install -y -qq --no-install-recommends "${office[@]}" >/dev/null || { echo "0 passed, 1 failed"; exit 1; }; fi
fi
# Azurite, the Azure Storage emulator from npm, for KHAzureFunctions' tests (installed outside the repo).
AZ=/tmp/enterprise-azurite
if [ ! -x "$AZ/node_modules/.bin/azurite-blob" ]; then
  command -v npm >/dev/null || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq nodejs npm >/dev/null; }
  mkdir -p "$AZ" && { [ -f "$AZ/package.json" ] || echo '{"private":true}' > "$AZ/package.json"; }
  (cd "$AZ" && npm install --no-audit --no-fund azurite@3.37.0 >/dev/null 2>&1)
fi
export AZURITE_BLOB="$AZ/node_modules/.bin/azurite-blob"
dotnet restore Enterprise.sln >/tmp/enterprise-restore.log 2>&1 || { tail -30 /tmp/enterprise-restore.log; echo "0 passed, 1 failed"; exit 1; }
dotnet build Enterprise.sln --no-restore -nologo -v q >/tmp/enterprise-build.log 2>&1 || { grep -E 'error' /tmp/enterprise-build.log | sort -u | head -60; echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
out=tests/Enterprise.Tests/bin/Debug
xml=$(mktemp)
xvfb-run -a mono "$runner" "$out/Enterprise.Tests.dll" -noshadow -parallel none -xml "$xml"
rc=$?
passed=$(grep -o 'passed="[0-9]*"' "$xml" | head -1 | grep -o '[0-9]*')
failed=$(grep -o 'failed="[0-9]*"' "$xml" | head -1 | grep -o '[0-9]*')
echo "${passed:-0} passed, ${failed:-1} failed"
[ "$rc" -eq 0 ] && [ "${failed:-1}" -eq 0 ]
