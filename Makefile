# make test: builds the stand-ins, the library and the tests, and runs the tests.
# make example: builds and runs the example program.
NUGET := $(shell dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
RUNNER := $(NUGET)xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
STUBS := stubs/libmtapi.so stubs/libuser32.so stubs/libWSOCK32.so
export LD_LIBRARY_PATH := $(CURDIR)/stubs
export MONO_IOMAP := all

test: $(STUBS)
	dotnet build tests
	xvfb-run -a mono $(RUNNER) tests/bin/Debug/net48/MT3API.Tests.dll -noshadow

stubs/lib%.so: stubs/%.c
	gcc -shared -fPIC -Wall -O2 -o $@ $< -lm -lpthread

.PHONY: test
