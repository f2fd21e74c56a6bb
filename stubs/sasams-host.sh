#!/bin/sh
# Stand-in for the installation of the host SASAMS school-administration system, which is not
# rebuilt here. Usage: sasams-host.sh FOLDER EMIS_NUMBER DISTRICT_NAME
# Writes what the form reads: the system configuration file under Mono's common application data
# folder (/usr/share), the school configuration file, the database (SQLite, for the OleDb
# stand-in) with table School (EmisNumber, DistrictName), and the registry value
# Startup\Database in Mono's registry file.
set -e
folder=$1 emis=$2 district=$3
system=/usr/share/DepartmentOfBasicEducation/SASAMSInterface/SASAMSInterfaceSchool/ControlSchoolInterface
registry="$HOME/.mono/registry/CurrentUser/software/vb and vba program settings/mivatiaemis/startup"
digit=$(echo "$emis" | cut -c1)
case $digit in [1-9]) ;; *) digit=0 ;; esac
province=$(echo National WesternCape EasternCape NorthernCape FreeState KwazuluNatal NorthWest Gauteng Mpumalanga Limpopo | cut -d' ' -f$((digit + 1)))
mkdir -p "$system" "$folder/Configuration" "$registry"
echo "<sasams><ConfigurationPath>$folder/Configuration</ConfigurationPath></sasams>" > "$system/SASAMSInterfaceConfiguration.xml"
echo "<sasams><InterfaceFilesPath>$folder/InterfaceFiles</InterfaceFilesPath></sasams>" > "$folder/Configuration/SASAMSInterfaceConfiguration_${province}_$emis.xml"
rm -f "$folder/SASAMS.mdb"
printf '"%s","%s"\n' "$emis" "$district" | sqlite3 "$folder/SASAMS.mdb" "CREATE TABLE School (EmisNumber TEXT, DistrictName TEXT)" ".import --csv /dev/stdin School"
echo "<values><value name=\"Database\" type=\"string\">$folder/SASAMS.mdb</value></values>" > "$registry/values.xml"
