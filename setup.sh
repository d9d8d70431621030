#!/usr/bin/env bash
# Installs with apt-get what the build, the program and its tests need on a Debian machine that has
# the .NET SDK: Mono with WinForms and Mono.Data.Sqlite, Xvfb and a window manager, sqlite3, gcc,
# and a Tahoma font.
set -euo pipefail
packages="mono-runtime mono-devel libmono-system-windows-forms4.0-cil libmono-sqlite4.0-cil
  libmono-system-data4.0-cil libmono-system-xml-linq4.0-cil xvfb xauth matchbox-window-manager sqlite3 gcc fonts-wine fontconfig"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing >/dev/null
fi
# The screens are drawn in Tahoma, as on the terminal: Wine's copy of the font.
if [ ! -e /usr/local/share/fonts/wine ]; then
  mkdir -p /usr/local/share/fonts
  ln -s /usr/share/wine/fonts /usr/local/share/fonts/wine
  fc-cache -f >/dev/null
fi
