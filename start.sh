#!/bin/bash
# Builds the program if needed and starts it, with any arguments given, against the stand-ins of
# stubs/: three Sentry units, and the Windows Installer and shell stand-ins.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q -clp:ErrorsOnly
exe="$PWD/src/bin/Debug/net48/SentryApplicationProgrammer.exe"
# Mono takes user settings from user.config alone, so BroadcastAddress is pointed at this machine
# there, in the folder that Mono names after the program's path; HexFilePath kept there stays.
config="${XDG_DATA_HOME:-$HOME/.local/share}/SentryApplicationProgrammer/SentryApplicationProgrammer.exe_Url_$(printf %s "file://$exe" | sha1sum | cut -c1-40)/user.config"
if ! grep -qs 'name="BroadcastAddress"' "$config"; then
    mkdir -p "$(dirname "$config")"
    cat >"$config" <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <configSections>
    <sectionGroup name="userSettings" type="System.Configuration.UserSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089">
      <section name="SentryApplicationProgrammer.My.MySettings" type="System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" requirePermission="false" />
    </sectionGroup>
  </configSections>
  <userSettings><SentryApplicationProgrammer.My.MySettings>
  <setting name="BroadcastAddress" serializeAs="String">
    <value />
  </setting>
</SentryApplicationProgrammer.My.MySettings></userSettings>
</configuration>
XML
fi
sed -i '/name="BroadcastAddress"/{n;s|<value.*|<value>127.255.255.255</value>|}' "$config"
. stubs/standins.sh 3
mono "$exe" "$@"
