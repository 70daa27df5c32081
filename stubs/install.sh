#!/usr/bin/env bash
# Installs on a fresh Debian machine what the program, its stand-ins and tests need:
# Mono's runtime with its Windows Forms and Data libraries, Xvfb, and PostgreSQL 15.
set -euo pipefail
pkgs="mono-runtime libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil libmono-system-io-compression4.0-cil xvfb xauth postgresql-15 locales"
missing=""
for p in $pkgs; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
# The program runs with a German culture; Mono needs the locale for UTF-8 output.
if ! locale -a 2>/dev/null | grep -qi '^de_DE\.utf-\?8$'; then
  sed -i 's/^# *de_DE.UTF-8 UTF-8/de_DE.UTF-8 UTF-8/' /etc/locale.gen
  grep -q '^de_DE.UTF-8 UTF-8' /etc/locale.gen || echo 'de_DE.UTF-8 UTF-8' >> /etc/locale.gen
  locale-gen >/dev/null
fi
