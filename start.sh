#!/bin/sh
# Starts YBKO from out/ (see build.sh) on $DISPLAY, or on an Xvfb display :99 of its own, with
# the board stand-in on 127.0.0.1:$BOARD_PORT (8421 unless set) reached through http_proxy, and
# the IE stand-in open at message 1 of its topic. The stand-ins stop when YBKO ends.
cd "$(dirname "$0")/out"
if [ -z "$DISPLAY" ]; then
    export DISPLAY=:99
    Xvfb $DISPLAY -screen 0 1024x768x24 & xvfb=$!
    sleep 1
fi
port=${BOARD_PORT:-8421}
mono Board.exe $port 100 & board=$!
./iexplore "http://messages.yahoo.co.jp/bbs?.mm=GN&board=1834578&tid=ybko&sid=1834578&mid=1" & ie=$!
http_proxy=http://127.0.0.1:$port mono YahooBbsKeyOp.exe
kill $board $ie $xvfb
