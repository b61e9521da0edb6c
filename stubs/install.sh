#!/bin/bash
# Installs Debian's Mono packages where they are missing, builds the caspol.exe stand-in and copies
# it into Mono's runtime directory, over Mono's own caspol.exe, which does not work. Run as root.
set -e
cd "$(dirname "$0")"
packages="mono-devel libmono-system-windows-forms4.0-cil libmono-system-configuration-install4.0-cil xvfb"
if ! dpkg -s $packages > /dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
dotnet build caspol
cp caspol/bin/Debug/net48/caspol.exe /usr/lib/mono/4.5/caspol.exe
