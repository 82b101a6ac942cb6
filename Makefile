# `make test` builds the stand-ins in stubs/, the program and the tests, then runs the tests under
# Xvfb. `make run` starts the program, with ARGS handed on to it.
PACKAGES := $(shell dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
export LD_LIBRARY_PATH := $(CURDIR)/stubs/bin

build:
	mkdir -p stubs/bin
	gcc -shared -fPIC -o stubs/bin/libuser32.so stubs/user32.c
	gcc -shared -fPIC -o stubs/bin/libuxtheme.so stubs/uxtheme.c
	dotnet build tests/Tests.vbproj

test: build
	xvfb-run -a mono $(PACKAGES)xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll -parallel none

run: build
	mono src/bin/Debug/net48/QC.exe $(ARGS)
