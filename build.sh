#!/bin/sh
# Builds YBKO and its stand-ins (stubs/) into out/; "./build.sh test" then runs the tests.
set -e
cd "$(dirname "$0")"
dotnet build src -o out
dotnet build stubs/Board -o out
gcc -shared -fPIC -Wall -o out/libuser32.so stubs/user32.c -lX11 -lpthread
gcc -Wall -o out/iexplore stubs/iexplore.c -lX11
if [ "$1" = test ]; then dotnet test tests; fi
