#!/usr/bin/env bash
# STAND-IN network for the field devices: a network namespace "galnora" joined to this machine by a
# veth pair, this machine's side at 10.77.0.1 and, inside, the device addresses that
# 002_GALNORA/src/App.config names (IPdeviceN). Bring it up before the service starts, so that the
# service reaches its devices here and nowhere else.
#   bash stubs/dispositivi.sh up | down
set -euo pipefail
NS=galnora
DEVICES="10.77.0.11 10.77.0.12 10.77.0.13"
case "${1:-}" in
  up)
    ip netns add "$NS"
    ip link add galnora0 type veth peer name galnora1
    ip link set galnora1 netns "$NS"
    ip addr add 10.77.0.1/24 dev galnora0
    ip link set galnora0 up
    ip netns exec "$NS" ip link set lo up
    for a in $DEVICES; do ip netns exec "$NS" ip addr add "$a/24" dev galnora1; done
    ip netns exec "$NS" ip link set galnora1 up
    ;;
  down)
    ip link del galnora0 2>/dev/null || true
    ip netns del "$NS"
    ;;
  *)
    echo "usage: $0 up|down" >&2
    exit 2
    ;;
esac
