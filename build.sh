#!/bin/sh
# Builds the site (with the calendar and the stand-ins it references) and puts the client files
# of the stand-ins where the pages expect them.
set -e
root=$(cd "$(dirname "$0")" && pwd)
cd "$root"
dotnet build 001_GARTANO/src/GARTANO.vbproj -nologo -v q -clp:ErrorsOnly
site=001_GARTANO/src
example=002_DrameTecCalendar/example
mkdir -p "$site/Res" "$site/res" "$example/bin" "$example/res"
cp stubs/obout_ASPTreeView_2_NET/ob_tree.js "$site/"
cp stubs/obout_ASPTreeView_2_NET/ob_tree.css "$site/Res/"
for dir in "$site" "$example"; do
  cp stubs/oboutCalendar/oboutCalendar.js "$dir/"
  cp stubs/oboutCalendar/res/* "$dir/res/"
done
cp "$site/bin/DrameTec.Calendar.dll" "$example/bin/"
