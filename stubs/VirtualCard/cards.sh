# Sourced by test scripts and start commands: runs pcscd (with Debian's vpcd reader driver) and virtual cards
# (stubs/VirtualCard, the stand-in for the card device) as children of the calling shell, and stops them by PID.
#   cards_build                 build the virtual card
#   pcscd_start                 start pcscd in the foreground mode; returns once vpcd listens
#   card_start <file> [<port>]  start a card with the content of <file> in the reader at <port> (35963 = "Virtual PCD 00 00",
#                               the default; 35964 = "Virtual PCD 00 01"); returns once pcscd has powered it on
#   cards_stop                  stop the cards, then pcscd (for a trap EXIT)
# Logs go to $CARDS_LOGS (a new temporary directory unless set).
VCARD_DIR=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
CARDS_LOGS=${CARDS_LOGS:-$(mktemp -d)}
CARD_PIDS=()
PCSCD_PID=

cards_build() {
  dotnet build "$VCARD_DIR/VirtualCard.csproj" -nologo -v q -o "$VCARD_DIR/bin/card" >/dev/null
}

# Waits up to 20 s for a command to succeed.
cards_wait() {
  for _ in $(seq 200); do "$@" && return 0; sleep 0.1; done
  echo "cards.sh: timed out waiting for: $*" >&2; return 1
}

pcscd_start() {
  /usr/sbin/pcscd --foreground > "$CARDS_LOGS/pcscd.log" 2>&1 &
  PCSCD_PID=$!
  # vpcd's port 35963 (0x8C7B) listening; connecting to test it would insert a card.
  cards_wait grep -q ':8C7B 00000000:0000 0A' /proc/net/tcp
}

card_start() {
  local port=${2:-35963}
  dotnet "$VCARD_DIR/bin/card/VirtualCard.dll" "$1" "$port" > "$CARDS_LOGS/card-$port.log" 2>&1 &
  CARD_PIDS+=($!)
  # pcscd asks a card for its ATR when it has found it in the reader.
  cards_wait grep -q '^control 4' "$CARDS_LOGS/card-$port.log"
}

cards_stop() {
  local pid
  for pid in "${CARD_PIDS[@]}" $PCSCD_PID; do
    kill -TERM "$pid" 2>/dev/null && wait "$pid" 2>/dev/null || true
  done
  CARD_PIDS=(); PCSCD_PID=
}
