#!/bin/sh
# Starts YBKO from out/ (see build.sh) on $DISPLAY, or on an Xvfb display :99 of its own.
cd "$(dirname "$0")/out"
if [ -z "$DISPLAY" ]; then
    export DISPLAY=:99
    Xvfb $DISPLAY -screen 0 1024x768x24 & xvfb=$!
    sleep 1
fi
mono YahooBbsKeyOp.exe
[ -z "$xvfb" ] || kill $xvfb
