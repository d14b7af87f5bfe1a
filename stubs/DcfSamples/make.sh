#!/usr/bin/env bash
# Writes the sample DCF files of the stand-ins into FOLDER with the project's own DCF writer
# (006's CManagedDCFDataParser), through DcfSamples.exe under Mono.   Usage: make.sh FOLDER
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
folder="${1:?usage: make.sh FOLDER}"
dotnet build -nologo -v:q "$here/DcfSamples.csproj" >&2
mono "$here/bin/Debug/net48/DcfSamples.exe" "$folder"
