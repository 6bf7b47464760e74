#!/bin/bash
# スイートの起動スクリプト: ./run.sh PROGRAM [args]
# out/PROGRAM.exe を Mono で起動する (Shift_JIS ロケール、MONO_IOMAP、ODBCSYSINI、ディスプレイが無ければ xvfb-run)。
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
if ! locale -a 2>/dev/null | grep -qi '^ja_JP\.sjis$'; then
  localedef -f SHIFT_JIS -i ja_JP ja_JP.SJIS >/dev/null 2>&1
fi
export LANG=ja_JP.SJIS
export MONO_IOMAP=all
export ODBCSYSINI="$ROOT/stubs/odbc"
export LD_LIBRARY_PATH="$ROOT/out${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export PATH="$ROOT/stubs/bin:$PATH"
"$ROOT/stubs/cups/printer.sh"
NAME="$1"; shift
[ -n "$NAME" ] || { echo "usage: ./run.sh PROGRAM [args]" >&2; exit 2; }
# Windows で exe の名前がプロセス名になるように、Mono をプログラム名のリンク (out/.proc/NAME) で起動する。
# プログラムの二重起動チェック (GetProcessesByName) はほかの Mono のプロセスをその名前で見る。
MONO="$ROOT/out/.proc/$NAME"
if [ ! -x "$MONO" ]; then
  mkdir -p "$ROOT/out/.proc"
  ln -f "$(readlink -f "$(command -v mono)")" "$MONO" 2>/dev/null || cp "$(readlink -f "$(command -v mono)")" "$MONO"
fi
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a "$MONO" "$ROOT/out/$NAME.exe" "$@"
fi
exec "$MONO" "$ROOT/out/$NAME.exe" "$@"
