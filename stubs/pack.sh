#!/bin/sh
# Repacks the two harness plugin stand-ins into the archives that src/DSHL.vbproj embeds.
set -eu
cd "$(dirname "$0")"
Out=$(mktemp -d)
(cd dsh-launcher-link && npm pack --silent --pack-destination "$Out" >/dev/null)
(cd dshl-orb-agent && npm pack --silent --pack-destination "$Out" >/dev/null)
cp "$Out/dsh-launcher-link-0.2.8.tgz" ../src/Resources/LauncherLink.tgz
cp "$Out/dshl-orb-agent-0.2.3.tgz" ../src/Resources/OrbAgent.tgz
rm -rf "$Out"
