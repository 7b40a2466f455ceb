# Sourced by the KE Multimeter's start and test scripts. Mono's Encoding.Default follows the
# locale's charset, and the program's Chr/Asc and Encoding.Default byte handling needs
# Windows-1252 there. glibc names that charset "CP1252", which Mono does not resolve, so a copy of
# the charmap named windows-1252 is compiled once into $KE_LOCPATH (needs the package locales).
KE_LOCPATH=${KE_LOCPATH:-${TMPDIR:-/tmp}/ke-locale}
if [ ! -e "$KE_LOCPATH/en_US.windows-1252/LC_CTYPE" ]; then
  mkdir -p "$KE_LOCPATH"
  zcat /usr/share/i18n/charmaps/CP1252.gz |
    sed 's/^<code_set_name> .*/<code_set_name> windows-1252/' >"$KE_LOCPATH/windows-1252"
  localedef -i en_US -f "$KE_LOCPATH/windows-1252" "$KE_LOCPATH/en_US.windows-1252" || true
fi
export LOCPATH=$KE_LOCPATH LANG=en_US.windows-1252 LC_ALL=en_US.windows-1252
