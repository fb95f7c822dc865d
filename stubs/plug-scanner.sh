#!/bin/sh
# Stand-in for the USB scanner: "plugs it in" the way Windows records it, as
# HKLM\SYSTEM\ControlSet001\Enum\usbcdcacm\VID_0C2E&PID_<PID>&MI_00\<a new instance>\Device Parameters,
# PortName = PORT,
# in Mono's registry (a values.xml per key, under MONO_REGISTRY_PATH, else /etc/mono/registry).
# Usage: plug-scanner.sh PORT [PID]; PID 0914 (the default) or 0BEA.
set -e
pid=$(echo "${2:-0914}" | tr A-Z a-z)
key="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/system/controlset001/enum/usbcdcacm/vid_0c2e&pid_$pid&mi_00/6&$$&0&0000/device parameters"
mkdir -p "$key"
printf '<values>\n<value name="PortName" type="string">%s</value>\n</values>\n' "$1" > "$key/values.xml"
