#!/usr/bin/env bash
# Runs a command on this machine's stand-in for the device: installs what is missing, builds
# everything, lays out the device folders and sets what the programs need under Mono.
set -e
cd "$(dirname "$0")"
dpkg -s mono-complete xvfb xauth gcc >/dev/null 2>&1 || {
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth gcc
}
dotnet build WindowsMobileParts.slnx -nologo -v q
# \Windows and \Temp always exist on a device. Its file system ignores letter case, but Mono maps
# only the backslashes, so the lower-case spellings that the code uses are laid out as links.
mkdir -p /Windows/StartUp /Temp
ln -sfn /Windows /windows
ln -sfn StartUp /Windows/startup
export MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/stubs/coredll"
if [ -z "$DISPLAY" ]; then set -- xvfb-run -a "$@"; fi
exec "$@"
