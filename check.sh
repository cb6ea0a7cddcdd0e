#!/usr/bin/env bash
# Installs what EFAST needs from Debian, starts the PDF printer, builds and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-complete libgdiplus xvfb cups printer-driver-cups-pdf poppler-utils libtiff-dev xdotool gcc >/dev/null
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 30); do lpstat -r >/dev/null 2>&1 && break; sleep 1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
export EFAST_PDF=/var/spool/cups-pdf/efast
mkdir -p $EFAST_PDF
sed -i "s|^Out .*|Out $EFAST_PDF|" /etc/cups/cups-pdf.conf
dotnet build tests/EFAST.Tests.vbproj -c Release -nologo -v q
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
bash mono-config.sh tests/bin/Release/net48
cd tests/bin/Release/net48
rm -rf eventlog Trace*.txt
MONO_CONFIG=$PWD/mono.config MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$PWD/eventlog xvfb-run -a mono "$runner" EFAST.Tests.dll -noshadow
