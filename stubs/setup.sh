# Sourced (bash) from the repo root by the build/test and start scripts: installs what is missing,
# starts CUPS with the queues Receipt and Office (the default), builds the winspool stand-in and
# puts the stand-ins (stubs/bin, stubs/winspool) where ClientApp and Mono find them.
_stubs="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
_missing=""
for _p in mono-runtime mono-devel libmono-system-windows-forms4.0-cil libmono-system-web4.0-cil xvfb xauth cups cups-client cups-bsd gcc; do
	dpkg-query -W -f='${Status}' "$_p" 2>/dev/null | grep -q "ok installed" || _missing="$_missing $_p"
done
if [ -n "$_missing" ]; then
	apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $_missing
fi
if ! lpstat -r 2>/dev/null | grep -qx "scheduler is running"; then
	mkdir -p /run/cups && cupsd
	for _i in $(seq 50); do lpstat -r 2>/dev/null | grep -qx "scheduler is running" && break; sleep 0.2; done
fi
lpadmin -p Receipt -E -v file:///dev/null
lpadmin -p Office -E -v file:///dev/null
lpadmin -d Office
export PRINT_SPOOL="${PRINT_SPOOL:-/tmp/clientapp-spool}"
mkdir -p "$PRINT_SPOOL"
gcc -shared -fPIC -o "$_stubs/winspool/libwinspool.Drv.so" "$_stubs/winspool/winspool.c"
case ":${LD_LIBRARY_PATH:-}:" in *":$_stubs/winspool:"*) ;; *) export LD_LIBRARY_PATH="$_stubs/winspool${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" ;; esac
case ":$PATH:" in *":$_stubs/bin:"*) ;; *) export PATH="$_stubs/bin:$PATH" ;; esac
export MONO_IOMAP=all
unset _stubs _missing _p _i
