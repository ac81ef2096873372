#!/bin/sh
# Removes what FrpDeploy.sh installed. ModFrp.RemoveFrpAsync pipes this script to
#   [sudo -n] sh -s -- <id>
# from the SSH user's home. It prints exactly REMOVED on stdout when the service, its files and the stage are gone
# (also when they were already gone); everything else goes to stderr.
set -eu

main() {
    Id=$1
    case "$Id" in dshl-[0-9a-f]*) ;; *) echo "invalid id: $Id" >&2; return 2 ;; esac
    case "$Id" in *[!0-9a-z-]*) echo "invalid id: $Id" >&2; return 2 ;; esac
    Unit=/etc/systemd/system/$Id.service
    if [ -e "$Unit" ]; then
        systemctl disable --now "$Id.service" || true
        rm -f "$Unit"
        systemctl daemon-reload
        systemctl reset-failed "$Id.service" 2>/dev/null || true
    fi
    if systemctl is-active --quiet "$Id.service"; then
        echo "frps service is still running" >&2
        return 5
    fi
    rm -rf "/opt/$Id" ".cache/dshl-frp-$Id"
    echo REMOVED >&3
}

exec 3>&1 1>&2
main "$@" </dev/null
