#!/bin/bash
# プリンタの代わり (stand-in): Debian の CUPS (cups-daemon, cups-client) にファイルへ書くキューを1つ作り、既定にする。
# Mono の PrinterSettings.InstalledPrinters はこのキューを返す。キュー名は data/win.ini の [windows] device
# (GetProfileStringA が返す既定プリンタ) から取るので、両者はいつも同じ名前になる。
# run.sh と .ci/run が呼ぶ。キューがあれば何もしない。
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/../.." && pwd)"
PRN=$(sed -n 's/^device=\([^,]*\),.*/\1/p' "$ROOT/data/win.ini" | tr -d '\r')
[ -n "$PRN" ] && command -v cupsd >/dev/null || exit 0
lpstat -p "$PRN" >/dev/null 2>&1 && exit 0
if ! grep -q '^FileDevice Yes' /etc/cups/cups-files.conf 2>/dev/null; then
  echo 'FileDevice Yes' >> /etc/cups/cups-files.conf 2>/dev/null || exit 0
  pkill -x cupsd 2>/dev/null && sleep 1
fi
pgrep -x cupsd >/dev/null || cupsd
for i in 1 2 3 4 5 6 7 8 9 10; do lpstat -r 2>/dev/null | grep -q 'is running' && break; sleep 0.5; done
lpadmin -p "$PRN" -E -v "file:///tmp/$PRN.prn" 2>/dev/null && lpadmin -d "$PRN" 2>/dev/null
exit 0
