#!/usr/bin/env bash
# Stand-in for the installer of the main program (NA_Main), which this project does not hold.
# It creates the install folder with a placeholder NA_Main.exe and records the install and data
# folders under HKCU\NursesAideXP\System, where the updater looks for them. Under Mono the current
# user's registry is a tree of files under $HOME/.mono/registry.
# Usage: stubs/install_NA_Main.sh INSTALL_FOLDER DATA_FOLDER
set -e
[ $# -eq 2 ] || { echo "usage: $0 INSTALL_FOLDER DATA_FOLDER" >&2; exit 2; }
pgm=$(realpath -m "$1")/ data=$(realpath -m "$2")/
mkdir -p "$pgm" "$data"
[ -e "$pgm/NA_Main.exe" ] || echo "placeholder for the main program" > "$pgm/NA_Main.exe"
key="$HOME/.mono/registry/CurrentUser/nursesaidexp/system"
mkdir -p "$key"
cat > "$key/values.xml" <<XML
<values>
<value name="PgmLocation" type="string">$pgm</value>
<value name="DataLocation" type="string">$data</value>
</values>
XML
echo "NA_Main installed in $pgm, data in $data"
