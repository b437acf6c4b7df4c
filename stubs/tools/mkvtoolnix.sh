#!/bin/sh
# Stand-in for the Windows MKVToolNix programs (mkvmerge.exe, mkvextract.exe, MKVPropEdit.exe,
# MKVmerge.exe are links to this script): hands on to Debian's program of the same name, in lower
# case and without ".exe". Debian's mkvtoolnix knows no "--ui-language en" (only en_US, and
# English is its default), so that pair is dropped.
prog=$(basename "$0" .exe | tr 'A-Z' 'a-z')
for arg in "$@"; do
  shift
  if [ "$drop" = 1 ]; then
    drop=0
    [ "$arg" = en ] && continue
    set -- "$@" --ui-language
  fi
  if [ "$arg" = --ui-language ]; then drop=1; continue; fi
  set -- "$@" "$arg"
done
exec "$prog" "$@"
