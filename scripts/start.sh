#!/usr/bin/env bash
# Starts the launcher as its users do, against the stand-in site (three releases at the first start),
# on $DISPLAY or on a new Xvfb screen. Arguments go to the launcher (fixperm, fixicons).
source "$(dirname "${BASH_SOURCE[0]}")/setup.sh"
[ -f "$SITE_ROOT/autoUpdate/novaquest.version" ] ||
  mono "$BUILD/Site/Site.exe" publish "$SITE_ROOT" "$GAMES" "$LAUNCHER" game:1.0.0.1 images:1.0.0.1 game:1.0.0.2
[ -n "$DISPLAY" ] || start_xvfb
cd "$(dirname "$LAUNCHER")" && mono Launcher.exe "$@" || true
kill $SITE_PID ${XVFB_PID:-}
