#!/bin/sh
# Installs frps as a systemd service on the user's Linux server. ModFrp.DeployFrpAsync pipes this script to
#   [sudo -n] sh -s -- <stage> <id> <public-host> <control-port> <public-port> <amd64|arm64> <sha256>
# from the SSH user's home, after uploading frp.tar.gz and frps.json into <stage>. On success the only thing on
# stdout is the PEM certificate frps serves (frpc trusts it as its CA); everything else goes to stderr.
set -eu

main() {
    Stage=$1 Id=$2 Host=$3 ControlPort=$4 PublicPort=$5 Arch=$6 Digest=$7
    case "$Id" in dshl-[0-9a-f]*) ;; *) echo "invalid id: $Id" >&2; return 2 ;; esac
    case "$Id" in *[!0-9a-z-]*) echo "invalid id: $Id" >&2; return 2 ;; esac
    case "$Arch" in amd64|arm64) ;; *) echo "unsupported arch: $Arch" >&2; return 2 ;; esac
    Base=/opt/$Id
    Unit=/etc/systemd/system/$Id.service
    umask 077

    # The package must be the one the launcher checked before uploading.
    Actual=$(sha256sum "$Stage/frp.tar.gz" | cut -d ' ' -f 1)
    if [ "$Actual" != "$Digest" ]; then echo "frp package digest mismatch" >&2; return 3; fi
    test -s "$Stage/frps.json"

    # Both frp ports must be free before frps takes them.
    if command -v ss >/dev/null 2>&1; then
        for Port in "$ControlPort" "$PublicPort"; do
            if ss -Hltn "sport = :$Port" | grep -q .; then echo "port $Port is already in use" >&2; return 4; fi
        done
    fi

    mkdir -p "$Base"
    tar -xzf "$Stage/frp.tar.gz" -C "$Stage"
    cp "$Stage/frp_0.71.0_linux_$Arch/frps" "$Base/frps.new"
    chmod 755 "$Base/frps.new"
    mv -f "$Base/frps.new" "$Base/frps"
    cp "$Stage/frps.json" "$Base/frps.json"

    # Self-signed certificate for the public host; frpc checks it by serverName = the public host.
    case "$Host" in
        *[!0-9.]*) San="DNS:$Host" ;;
        *) San="IP:$Host" ;;
    esac
    cat > "$Base/openssl.cnf" <<CNF
[req]
distinguished_name = dn
x509_extensions = ext
prompt = no
[dn]
CN = $Host
[ext]
subjectAltName = $San
keyUsage = critical, digitalSignature, keyEncipherment
extendedKeyUsage = serverAuth
CNF
    openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 -config "$Base/openssl.cnf" \
        -keyout "$Base/server.key" -out "$Base/server.crt" 2>/dev/null
    rm -f "$Base/openssl.cnf"
    chmod 600 "$Base/server.key" "$Base/frps.json"
    chmod 644 "$Base/server.crt"

    cat > "$Unit" <<UNIT
[Unit]
Description=DSHL frp server ($Id)
After=network-online.target
Wants=network-online.target

[Service]
Type=simple
ExecStart=$Base/frps -c $Base/frps.json
Restart=on-failure
RestartSec=5

[Install]
WantedBy=multi-user.target
UNIT
    chmod 644 "$Unit"
    systemctl daemon-reload
    systemctl enable "$Id.service"
    systemctl restart "$Id.service"
    # frps exits at once on a bad config or a taken port, so give it a moment before asking.
    sleep 2
    if ! systemctl is-active --quiet "$Id.service"; then
        echo "frps service did not start" >&2
        return 5
    fi

    # The stage held the package and the token; it is no longer needed.
    rm -rf "$Stage"
    cat "$Base/server.crt" >&3
}

# The script comes on stdin, so nothing in it may read stdin; main is parsed whole before it runs.
exec 3>&1 1>&2
main "$@" </dev/null
