#!/usr/bin/env bash
# Runs its arguments in Debian's 32-bit Mono (i386 on x86_64, armhf on arm64; only x86_64 was
# tried), with libwinmm.so built from winmm/winmm.c standing in for winmm.dll's wave input.
# The first run installs what it needs as root, into the system and into stubs/mono32/.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=$here/mono32
if [ "$(dpkg --print-architecture)" = arm64 ]; then
    arch=armhf cc=arm-linux-gnueabihf-gcc ccpkg=gcc-arm-linux-gnueabihf
else
    arch=i386 cc="gcc -m32" ccpkg=gcc-multilib
fi
if [ ! -f "$dir/config" ]; then
    dpkg --add-architecture $arch
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends mono-devel \
        libmono-system-windows-forms4.0-cil xvfb xauth x11-utils $ccpkg $(printf "%s:$arch " libc6 \
        zlib1g libgssapi-krb5-2 libcairo2 libexif12 libfontconfig1 libgif7 libglib2.0-0 libharfbuzz0b \
        libjpeg62-turbo libpango-1.0-0 libpangocairo-1.0-0 libpng16-16 libtiff6 libx11-6)
    rm -rf "$dir" && mkdir -p "$dir/deb" && cd "$dir/deb"
    apt-get download mono-runtime-sgen:$arch mono-runtime-common:$arch libgdiplus:$arch
    for deb in *.deb; do dpkg -x "$deb" "$dir"; done
    sed "s|\$mono_libdir|$dir/usr/lib|g" "$dir/etc/mono/config" > "$dir/config"
fi
[ "$dir/usr/lib/libwinmm.so" -nt "$here/winmm/winmm.c" ] ||
    $cc -shared -fPIC -O2 -o "$dir/usr/lib/libwinmm.so" "$here/winmm/winmm.c"
export LD_LIBRARY_PATH=$dir/usr/lib MONO_CONFIG=$dir/config
exec "$dir/usr/bin/mono-sgen" "$@"
