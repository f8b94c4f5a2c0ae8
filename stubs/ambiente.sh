#!/bin/bash
# Lays out what this machine lacks and runs the command given inside it: a network
# namespace whose hosts file sends the host names the code dials to 127.0.0.1, the
# update server (servidor_ftp.py) and the internet (a TCP listener on port 80), an
# exFAT volume at /C that ignores case as drive C: does, the sample data
# (amostra.sh), Mono's registry with the values mainForm_Load reads, and Mono's
# environment (MONO_IOMAP, LANG, MONO_REGISTRY_PATH, a display from Xvfb when none
# is set). Cleans after itself, also when the command fails. Run as root.
stubs=$(cd "$(dirname "$0")" && pwd)
ns=ralbelix
trabalho=$(mktemp -d)
pids=()
limpa() {
    kill "${pids[@]}" 2>/dev/null
    wait "${pids[@]}" 2>/dev/null
    if mountpoint -q /C; then
        umount /C
        while pgrep -f "exfat-fuse $loop " >/dev/null; do sleep 0.2; done
    fi
    [ -n "$loop" ] && losetup -d "$loop"
    ip netns del $ns 2>/dev/null
    rm -rf /etc/netns/$ns "$trabalho"
}
trap limpa EXIT
set -e

ip netns del $ns 2>/dev/null || true
ip netns add $ns
ip netns exec $ns ip link set lo up
mkdir -p /etc/netns/$ns
export HOSTS=/etc/netns/$ns/hosts
echo "127.0.0.1 localhost www.google.com atualizacao.example" > $HOSTS

truncate -s 256M "$trabalho/C.img"
mkfs.exfat "$trabalho/C.img" >/dev/null
loop=$(losetup -f --show "$trabalho/C.img")
mkdir -p /C
mount.exfat-fuse "$loop" /C >/dev/null

export SERVIDOR_FTP=$trabalho/servidor STUBS=$stubs
bash "$stubs/amostra.sh"

export MONO_IOMAP=all LANG=pt_BR.UTF-8 MONO_REGISTRY_PATH=$trabalho/registro
export CHAVE_SISTEMA=$(grep -o 'OpenSubKey("[^"]*' "$stubs/../src/mainForm.vb" | tail -1 | cut -d'"' -f2)
chave=$MONO_REGISTRY_PATH/LocalMachine/$(printf '%s' "$CHAVE_SISTEMA" | sed 's/\\/\//g' | tr A-Z a-z)
mkdir -p "$chave"
cat > "$chave/values.xml" <<'FIM'
<values>
<value name="DirSistema" type="string">/C/Sistema\</value>
<value name="DirComp" type="string">/C/Sistema\Comp\</value>
</values>
FIM

ip netns exec $ns /usr/bin/python3 "$stubs/servidor_ftp.py" "$SERVIDOR_FTP" >/dev/null 2>&1 &
pids+=($!)
ip netns exec $ns /usr/bin/python3 -m http.server 80 --bind 127.0.0.1 >/dev/null 2>&1 &
pids+=($!)
if [ -z "$DISPLAY" ]; then
    ip netns exec $ns Xvfb :97 -nolisten tcp >/dev/null 2>&1 &
    pids+=($!)
    export DISPLAY=:97
fi
ip netns exec $ns bash -c 'until (exec 3<>/dev/tcp/127.0.0.1/21 && exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null; do sleep 0.2; done'

set +e
ip netns exec $ns "$@"
