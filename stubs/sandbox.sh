#!/usr/bin/env bash
# Runs a command in a mount namespace of its own in which /dev/null is bound over every /dev/ttyS*:
# on these machines /dev/ttyS0 is the machine's console, and the port scan must never open it.
# Those ports then fail to open at once, and the scan reports them as not accessible.
exec unshare -m sh -c 'for p in /dev/ttyS*; do [ -e "$p" ] && mount --bind /dev/null "$p"; done; exec "$@"' sh "$@"
