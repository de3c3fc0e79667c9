#!/bin/sh
# Stands in for the vendor's installer (saved by the program as mt940update.exe and started with "/S /currentuser" or "/S /allusers").
echo "mt940update stand-in started: $*"
