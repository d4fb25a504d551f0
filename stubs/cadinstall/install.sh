#!/bin/sh
# Stand-in for the CAD program's installer: copies the stand-in program (cadprogram) and the
# placeholder of its COM server DLL into FOLDER, and writes ProgramDrive, ProgramPath and
# ProgramName of version 2022 into Mono's registry files below $MONO_REGISTRY_PATH.
# Usage: MONO_REGISTRY_PATH=DIR install.sh FOLDER
set -e
: "${MONO_REGISTRY_PATH:?set MONO_REGISTRY_PATH to the registry folder the starter uses}"
mkdir -p "$1"
target=$(cd "$1" && pwd)
here=$(dirname "$0")
cp "$here/cadprogram" "$here/NemAll_AllplanComServer10.dll" "$target/"
chmod +x "$target/cadprogram"
# The starter joins drive, path, "\" and program name, as C: and \Programs\CAD on Windows.
drive="/$(echo "$target" | cut -d/ -f2)"
path="${target#"$drive"}"
key="$MONO_REGISTRY_PATH/LocalMachine/software/nemetschek/allplan/2022.0/installroot"
mkdir -p "$key"
cat > "$key/values.xml" <<XML
<values>
<value name="ProgramDrive" type="string">$drive</value>
<value name="ProgramPath" type="string">$path</value>
<value name="ProgramName" type="string">cadprogram</value>
</values>
XML
echo "Installed the stand-in CAD program in $target"
