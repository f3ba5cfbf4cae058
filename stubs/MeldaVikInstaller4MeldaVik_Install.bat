@echo off
rem Stand-in for the install script of the MeldaVik package, which is not part of this source.
rem DortaVel runs it after the removal script, from its working folder; it only logs its step there and ends.
echo Nieuwe versie geinstalleerd>> MeldaVikInstaller4MeldaVik.log
