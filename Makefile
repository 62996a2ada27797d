# The stand-in for the device library is found by Mono through LD_LIBRARY_PATH.
export LD_LIBRARY_PATH := $(CURDIR)/stubs

.PHONY: all test run

all: stubs/libRSSG2000.so

stubs/libRSSG2000.so: stubs/RSSG2000.c
	gcc -shared -fPIC -O2 -o $@ $<

test: stubs/libRSSG2000.so
	xvfb-run -a dotnet test tests/RSSG2010.Tests
	dotnet test tests/App.Tests

run: stubs/libRSSG2000.so
	dotnet build src/RSSG2010
	mono src/RSSG2010/bin/Debug/net48/RSSG2010.exe
