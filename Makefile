# build: the stand-ins and the script (into game/); test: build, then the tests under Mono in a temporary
# game folder; run: the game stand-in with the built script loaded.
NUGET := $(shell dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
XUNIT := $(NUGET)xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

.PHONY: build test run

build:
	dotnet build -nologo -v q stubs/GameHost/GameHost.vbproj
	dotnet build -nologo -v q src/App.vbproj

test: build
	dotnet build -nologo -v q tests/Tests.vbproj
	rm -rf /tmp/quantumbreak-game && mkdir -p /tmp/quantumbreak-game/scripts && ln -s scripts /tmp/quantumbreak-game/Scripts
	GAME_DIR=/tmp/quantumbreak-game MONO_IOMAP=all mono $(XUNIT) $(CURDIR)/tests/bin/Tests.dll -parallel none -noappdomain

run: build
	cd game && MONO_IOMAP=all mono GameHost.exe
