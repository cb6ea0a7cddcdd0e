#!/usr/bin/env bash
# Writes DIR/mono.config: Mono's own config with the GDI+ stand-ins of DIR/libgdiplus_shim.so first.
dir=$(cd "$1" && pwd)
{
  echo '<configuration>'
  echo '  <dllmap dll="gdiplus">'
  for f in GdipSaveImageToFile GdipSaveAddImage GdipSaveAdd GdipDrawString; do
    echo "    <dllentry dll=\"$dir/libgdiplus_shim.so\" name=\"$f\" target=\"$f\"/>"
  done
  echo '  </dllmap>'
  tail -n +2 /etc/mono/config
} > "$dir/mono.config"
