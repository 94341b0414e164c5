#!/usr/bin/env bash
# Builds MachineSpecificTweaks and runs it under Mono on a fresh copy of the stand-in Windows machine
# (stubs/machine) in a scratch folder, stubs/ first on PATH; the arguments are passed on.
set -e
root=$(cd "$(dirname "$0")" && pwd)
out=$(dotnet build "$root/src" -nologo -v q) || { echo "$out" >&2; exit 1; }
scratch=$(mktemp -d)
mkdir -p "$scratch/registry" "$scratch/home/.mono/registry"
cp -r "$root/stubs/machine/LocalMachine" "$scratch/registry/"
cp -r "$root/stubs/machine/CurrentUser" "$scratch/home/.mono/registry/"
# Mono sees C:\Windows\Resources\Themes\NAME as a file of that name in the working folder.
(cd "$root/stubs/machine/Themes" && find . -type f) | while read -r f; do
  f=${f#./}
  cp "$root/stubs/machine/Themes/$f" "$scratch/C:\\Windows\\Resources\\Themes\\${f//\//\\}"
done
echo "stand-in machine: $scratch" >&2
cd "$scratch"
# bcdedit and netsh are started without waiting: the pipe ends when they do.
MONO_REGISTRY_PATH="$scratch/registry" HOME="$scratch/home" PATH="$root/stubs:$PATH" \
  mono "$root/src/bin/Debug/net48/MachineSpecificTweaks.exe" "$@" | cat
exit "${PIPESTATUS[0]}"
