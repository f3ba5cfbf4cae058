@echo off
rem Stand-in for the removal script of the MeldaVik package, which is not part of this source.
rem DortaVel runs it first, from its working folder; it only logs its step there and ends.
echo Vorige versie verwijderd>> MeldaVikInstaller4MeldaVik.log
