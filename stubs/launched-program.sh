#!/bin/sh
# Stand-in for the programs the client launches (Initializer.exe, wns\ToastTOS.exe,
# Binn\RayMediTACC.exe, ConnectPlusWebSync.exe): services.sh lays it out under the application
# path. It records how it was started, its path and then one argument a line, closed by "--".
{ printf '%s\n' "$0" "$@"; echo --; } >> /var/lib/wns/launched.log
