#!/usr/bin/env bash
# Prints a mono config that lets Mono's SerialPort open a pseudo-terminal: /etc/mono/config with
# MonoPosixHelper's set_signal, which ptys refuse, mapped to libc's abs (which leaves it at 0).
sed 's|<dllmap dll="MonoPosixHelper".*|<dllmap dll="MonoPosixHelper" os="!windows"><dllentry dll="libc.so.6" name="set_signal" target="abs"/><dllentry dll="libMonoPosixHelper.so" name="open_serial" target="open_serial"/></dllmap>|' /etc/mono/config
