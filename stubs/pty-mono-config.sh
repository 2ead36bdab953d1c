# Sourced by start.sh and test.sh: writes a copy of Mono's /etc/mono/config in which
# SerialPort's DTR/RTS call (set_signal in MonoPosixHelper, whose TIOCMGET fails on a
# pseudo-terminal) goes to a harmless libc call, and sets PTY_MONO_CONFIG to it. Only for
# runs against the engine starter stand-in on a pseudo-terminal, never for a real port.
PTY_MONO_CONFIG=$(mktemp --suffix=.mono-config)
sed 's#</configuration>#<dllmap dll="MonoPosixHelper"><dllentry dll="libc.so.6" name="set_signal" target="sched_yield"/></dllmap>\n<dllmap dll="MonoPosixHelper" target="$mono_libdir/libMonoPosixHelper.so"/>\n</configuration>#' /etc/mono/config > "$PTY_MONO_CONFIG"
