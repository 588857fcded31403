# Builds the camera stand-in (stubs/), the program (src/) and its tests (tests/); see README.md.
XUNIT_CONSOLE = $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export LD_LIBRARY_PATH := $(CURDIR)/stubs:$(LD_LIBRARY_PATH)

stubs/libusblc32.so: stubs/usblc32.c
	gcc -shared -fPIC -O2 -o $@ $< -lpthread

test: stubs/libusblc32.so
	dotnet build tests
	mono $(XUNIT_CONSOLE) tests/bin/Debug/net48/USBLCVB2008.Tests.dll -noshadow

run: stubs/libusblc32.so
	dotnet build src
	mono src/bin/Debug/net48/USBLCVB2008.exe

.PHONY: test run
