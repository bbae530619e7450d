#!/usr/bin/env bash
# 代役 (stand-in) for the handheld terminal, a device that is not rebuilt here.
#   handy.sh port DIR          links the program's port DIR/COM<XmlPort> (Handy_B.xml) to one end of a
#                              pseudo-terminal pair from socat; the terminal's end is DIR/COM<XmlPort>.handy.
#                              It stays until it is killed.
#   handy.sh send DIR FILE...  plays a terminal that sends FILEs by YMODEM (lrzsz's sb) from that end
#                              to the program, which waits after F11 受信開始. What the program wrote while
#                              no terminal was on the line (its waiting "C"s, the CAN CAN of 中止) is read
#                              and dropped first, so each terminal starts on an empty line as a real one does.
set -euo pipefail
dir=$(cd "$2" && pwd)
port=COM$(iconv -f SHIFT_JIS -t UTF-8 "$dir/INI/Handy_B.xml" | sed -n 's:.*<XmlPort>\(.*\)</XmlPort>.*:\1:p')
case $1 in
port) exec socat PTY,link="$dir/$port",raw,echo=0 PTY,link="$dir/$port.handy",raw,echo=0 ;;
send) shift 2
      timeout 0.3 cat "$dir/$port.handy" > /dev/null || true
      exec sb --ymodem "$@" < "$dir/$port.handy" > "$dir/$port.handy" ;;
esac
