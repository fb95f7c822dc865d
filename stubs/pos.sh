#!/bin/sh
# Stand-in POS terminal: runs the given command on a POS of a restaurant whose waystation is this
# machine. The host name is STORE-POS01 (or POS_HOSTNAME) in a UTS namespace of its own (root's
# unshare -u); Xvfb gives a display when none is set; MONO_IOMAP=all lets Mono read the installer's
# Windows paths; RESTAURANT_SUBNET=127.0.0 puts the waystation at 127.0.0.124, where a sample
# selections.xml is laid when none is there, and the NP# CLI stand-in goes to E:\NewPOS61\NPSharpBin.
set -e
here=$(cd "$(dirname "$0")" && pwd)
waystation='/127.0.0.124/e$/source/NewPOS6.X/RestaurantBuilderTool'
mkdir -p "$waystation" /NewPOS61/NPSharpBin
[ -f "$waystation/selections.xml" ] || cp "$here/selections.xml" "$waystation/"
cp "$here/NPSharp.Cli.exe" /NewPOS61/NPSharpBin/
export MONO_IOMAP=all RESTAURANT_SUBNET=127.0.0
[ -n "$DISPLAY" ] || set -- xvfb-run -a "$@"
exec unshare -u sh -c 'hostname "$0" && exec "$@"' "${POS_HOSTNAME:-STORE-POS01}" "$@"
