#!/usr/bin/env bash
# Native stand-in for the Windows DLLs (user32, kernel32, oleacc) under Mono: not Windows.
# Builds libuser32.so, libkernel32.so and liboleacc.so with gcc into stubs/native/bin, then lays
# them next to every built assembly that calls one of those DLLs (Mono looks for "user32.dll" as
# libuser32.so in the calling assembly's folder). Mono's own /etc/mono/config sends "kernel32.dll"
# to the runtime itself, so an assembly calling "kernel32.dll" also gets a <name>.dll.config with
# a dllmap to libkernel32.so. Run by build.sh after the build; run it again after a build alone.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
root="$(cd "$here/../.." && pwd)"
mkdir -p "$here/bin"
# Files are replaced by a rename, never rewritten in place: a running program keeps the copy it loaded.
install_new() { if ! cmp -s "$1" "$2"; then cp "$1" "$2.$$" && mv -f "$2.$$" "$2"; fi; }
for lib in user32 kernel32 oleacc; do
  if [ "$here/$lib.c" -nt "$here/bin/lib$lib.so" ]; then
    gcc -shared -fPIC -O2 -Wall -o "$here/bin/lib$lib.so.$$" "$here/$lib.c" && mv -f "$here/bin/lib$lib.so.$$" "$here/bin/lib$lib.so"
  fi
done
map='<dllmap dll="i:kernel32.dll" target="libkernel32.so" os="!windows"/>'
find "$root" -path "$root/stubs/native" -prune -o -path '*/bin/*' \( -name '*.dll' -o -name '*.exe' \) -print |
while read -r asm; do
  calls=$(grep -aoiE '(user32|kernel32|oleacc)(\.dll)?' "$asm" | tr 'A-Z' 'a-z' | sort -u || true)
  [ -n "$calls" ] || continue
  case "$(basename "$asm")" in mscorlib.dll|System.*|Microsoft.*|xunit*|Mono.*|office.dll) continue ;; esac
  dir="$(dirname "$asm")"
  for lib in user32 kernel32 oleacc; do
    if grep -q "^$lib" <<<"$calls"; then install_new "$here/bin/lib$lib.so" "$dir/lib$lib.so"; fi
  done
  if grep -qx 'kernel32.dll' <<<"$calls"; then
    config="$asm.config"
    if [ ! -f "$config" ]; then
      printf '<configuration>\n  %s\n</configuration>\n' "$map" > "$config"
    elif ! grep -q 'libkernel32.so' "$config"; then
      sed -i "s#</configuration>#  $map\n</configuration>#" "$config"
    fi
  fi
done
