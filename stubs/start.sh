#!/bin/bash
# Starts the program on this machine against stand-ins for its hosts: Debian's pyftpdlib, a real
# FTP server, on 127.0.0.1 with the account "sample" (password "sample") whose folder holds the
# sample part file, and the FTD2XX.DLL stand-in for the driver and the board that the build puts
# beside the program. FTD2XX_STUB_DESCRIPTION picks the board, FTD2XX_STUB_LOG where its log goes.
set -e
cd "$(dirname "$0")/.."
dotnet build src -nologo -v q
root=$(mktemp -d)
mkdir "$root/sample"
cp tests/data/DSA6BIT.vec "$root/sample/"
port=${FTP_PORT:-2121}
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$port" -u sample -P sample -d "$root" 2>"$root.ftp.log" &
trap 'kill $!' EXIT
out=src/bin/Debug/net48
sed -i "s|<value>ftp://[^<]*</value>|<value>ftp://127.0.0.1:$port/</value>|" $out/DSAEVKSW.exe.config
export FTD2XX_STUB_LOG=${FTD2XX_STUB_LOG:-/tmp/ftd2xx-board.log}
mono $out/DSAEVKSW.exe
