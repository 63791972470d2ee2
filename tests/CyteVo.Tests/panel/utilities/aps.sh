#!/bin/sh
# The panel's aps utility (bin\aps.exe) as the tests need it (the panel itself is not here): what it tells about the
# applications of tests/psa.sql. --backup-instances -domain NAME prints instances-NAME.xml and leaves the
# APS controller's data of the application in the file the output names; --get-packages-global-settings
# prints packages.xml. Paths in the output are those of this folder.
bin=$(cd "$(dirname "$0")" && pwd)
case "$1" in
--backup-instances)
    echo "<apsc-data domain=\"$3\"/>" > "$bin/apsc-$3.xml"
    sed "s|@BIN@|$bin|g" "$bin/instances-$3.xml" ;;
--get-packages-global-settings)
    sed "s|@BIN@|$bin|g" "$bin/packages.xml" ;;
*)
    echo "unknown command $1" >&2; exit 1 ;;
esac
