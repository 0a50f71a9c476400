#!/bin/sh
# The CGI that Apache runs: the engine answers one request and writes its own status line (nph-).
here=$(cd "$(dirname "$0")/.." && pwd)
export MONO_IOMAP=all PATH_TRANSLATED="$here\\demo"
exec mono "$here/bin/ConsoleApplication2.exe"
