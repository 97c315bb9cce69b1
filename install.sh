#!/usr/bin/env bash
# Installs what a new machine lacks to build, run and test HealthyEdgeLite (the dotnet SDK is already there).
set -e
need=""
for p in mono-devel libgdiplus xvfb xauth xdotool gcc; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need
fi
