# Sourced by the README's commands and stubs/test.sh: points Mono at the stand-ins of stubs/.
root="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
export MONO_CONFIG="$root/stubs/bin/mono.config" MONO_IOMAP=all
export PATH="$root/stubs/bin:$root/stubs:$PATH"
export ALSA_CONFIG_PATH="$root/stubs/asound.conf"
