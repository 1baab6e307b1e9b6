#!/bin/sh
# Writes the Mono config ($1, e.g. FendeVex.exe.config) that maps the stdcall-decorated entry names
# of the DllImport / Declare lines in the given sources ("_D_StartDriver@4") to the stand-ins' plain
# C names (D_StartDriver): GNU ld can't export a name with '@'.
out=$1; shift
cat "$@" | tr -d '\r' | grep -oE 'DllImport\("[^"]+", *EntryPoint *= *"[^"]+"|Lib +"[^"]+" +Alias +"[^"]+"' |
  sed -E 's/^DllImport\("([^"]+)", *EntryPoint *= *"([^"]+)"$/\1 \2/; s/^Lib +"([^"]+)" +Alias +"([^"]+)"$/\1 \2/' |
  sort -u | awk '
    BEGIN { print "<configuration>" }
    $1 != dll { if (dll != "") print "  </dllmap>"; dll = $1; print "  <dllmap dll=\"" dll "\">" }
    { t = $2; sub(/^_/, "", t); sub(/@[0-9]+$/, "", t)
      print "    <dllentry dll=\"" dll "\" name=\"" $2 "\" target=\"" t "\"/>" }
    END { if (dll != "") print "  </dllmap>"; print "</configuration>" }' > "$out"
