#!/usr/bin/env bash
# The one test command: installs what a new machine lacks, starts nginx (tests/nginx.conf) on 127.0.0.1,
# runs the tests under Mono, stops nginx whatever happened, and exits with the tests' status.
set -u
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v nginx >/dev/null || [ ! -d /usr/lib/mono/gac/System.Windows.Forms ]; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel libmono-system-windows-forms4.0-cil nginx-light || exit 1
fi
prefix=$(mktemp -d)
mkdir "$prefix/data" && ln -s "$PWD"/tests/data/* "$prefix/data/"
# past2GiB.zip: archive.zip after 2 GiB of sparse zeros, for entries that lie past 2 GiB
truncate -s 2G "$prefix/data/past2GiB.zip" && cat tests/data/archive.zip >> "$prefix/data/past2GiB.zip" || exit 1
nginx -p "$prefix" -e error.log -c "$PWD/tests/nginx.conf" || exit 1
trap 'nginx -p "$prefix" -e error.log -c "$PWD/tests/nginx.conf" -s stop; rm -rf "$prefix"' EXIT
export MONO_IOMAP=all XDICONXT_WEB=http://127.0.0.1:8089/
dotnet test tests/XDIconXt.Tests.vbproj
