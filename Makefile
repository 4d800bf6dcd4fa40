# make test: builds the stand-ins, the library and the tests, and runs the tests.
# make example [ARGS="server port name leverage balance"]: builds and runs the example program.
NUGET := $(shell dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
RUNNER := $(NUGET)xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
STUBS := stubs/libmtapi.so stubs/libuser32.so stubs/libWSOCK32.so
export LD_LIBRARY_PATH := $(CURDIR)/stubs

test: $(STUBS)
	dotnet build tests
	xvfb-run -a mono $(RUNNER) tests/bin/Debug/net48/MT3API.Tests.dll -noshadow

example: $(STUBS)
	dotnet build examples
	MTAPI_NEWS=$(CURDIR)/examples/news.txt xvfb-run -a mono examples/bin/Debug/net48/Example.exe $(ARGS)

stubs/lib%.so: stubs/%.c
	gcc -shared -fPIC -Wall -O2 -o $@ $< -lm -lpthread

.PHONY: test example
