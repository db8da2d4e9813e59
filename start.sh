#!/usr/bin/env bash
# Starts ZenriDex Blocker from bin/ under Mono, with its arguments (e.g. ./start.sh -list-blocks).
# With no display it starts Xvfb (and a system tray, trayer, when installed) on :99. On a machine where the
# blocker was never installed it runs the install's last step first: the helper stand-in's -first-run,
# which writes the installer's key, makes the databases from schema/ and starts the blocker.
cd "$(dirname "$0")/bin"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then
  export DISPLAY=:99
  [ -e /tmp/.X11-unix/X99 ] || { Xvfb :99 -screen 0 1280x900x24 >/dev/null 2>&1 & sleep 1; }
  command -v trayer >/dev/null && ! pgrep -x trayer >/dev/null && { trayer --edge top --align right --widthtype pixel --width 60 --height 24 >/dev/null 2>&1 & }
fi
if [ ! -d /etc/mono/registry/LocalMachine/software/zenridex/blocker/settings ]; then
  exec mono ServiceHub.Helper.exe -first-run
fi
exec mono "ZenriDex Blocker.exe" "$@"
