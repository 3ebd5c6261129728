#!/bin/sh
# Stand-in FTP server for FTPTransferFile's jobs and tests: Debian's python3-pyftpdlib serving
# FOLDER, writable, on 127.0.0.1 to one user.
# Usage: stubs/ftpserver.sh FOLDER USER PASSWORD PORT
exec /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$4" -w -d "$1" -u "$2" -P "$3"
