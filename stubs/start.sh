#!/usr/bin/env bash
# Builds the setup program and the stand-ins, puts the stand-ins where the program looks for them
# under Mono, and starts the program. Needs a display, and write access to "/Microsoft Shared".
set -euo pipefail
cd "$(dirname "$0")/.."
for project in src stubs/VSTOInstaller stubs/VstoRuntimeSetup; do
  dotnet build "$project" --nologo -v quiet
done
app=src/bin/Debug/net48
# CommonProgramFiles is empty under Mono, so the program looks for the installer from the root.
mkdir -p "/Microsoft Shared/VSTO/10.0" "$app/vsto"
cp stubs/VSTOInstaller/bin/Debug/net48/VSTOInstaller.exe "/Microsoft Shared/VSTO/10.0/"
cp stubs/VstoRuntimeSetup/bin/Debug/net48/setup.exe stubs/vsto/*.vsto "$app/vsto/"
cd "$app"
MONO_IOMAP=all exec mono PPtFigureAssistSetup.exe
