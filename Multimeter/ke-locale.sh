# Sourced by the KE Multimeter's start and test scripts. The program is written for a German
# culture (its default texts and the wizard's input read "0,000"), and Mono's Encoding.Default
# follows the locale's charset, where the program's Chr/Asc and Encoding.Default byte handling
# needs Windows-1252. glibc names that charset "CP1252", which Mono does not resolve, so a copy of
# the charmap named windows-1252 is compiled once into $KE_LOCPATH (needs the package locales).
KE_LOCPATH=${KE_LOCPATH:-${TMPDIR:-/tmp}/ke-locale}
if [ ! -e "$KE_LOCPATH/de_DE.windows-1252/LC_CTYPE" ]; then
  mkdir -p "$KE_LOCPATH"
  zcat /usr/share/i18n/charmaps/CP1252.gz |
    sed 's/^<code_set_name> .*/<code_set_name> windows-1252/' >"$KE_LOCPATH/windows-1252"
  localedef -i de_DE -f "$KE_LOCPATH/windows-1252" "$KE_LOCPATH/de_DE.windows-1252" || true
fi
# System messages stay in C: German ones in Windows-1252 break Mono's reading of them (an
# ExecutionEngineException where an IOException is due).
unset LC_ALL
export LOCPATH=$KE_LOCPATH
export LANG=de_DE.windows-1252 LC_CTYPE=de_DE.windows-1252 LC_MESSAGES=C
