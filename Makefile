# make test: builds the program, the stand-ins in stubs/ and the tests, then runs the tests.
# make run:  builds the program and the stand-ins, then starts QDC (needs an X display).
OUT := src/bin/Debug/net48
TEST_OUT := tests/bin/Debug/net48
XUNIT := $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
STUBS := ftd2xx kernel32

build:
	dotnet build -v q --nologo src/QDC.vbproj
	for s in $(STUBS); do gcc -shared -fPIC -O2 -o $(OUT)/lib$$s.so stubs/$$s.c -lpthread || exit 1; done

test: build
	dotnet build -v q --nologo tests/QDC.Tests.vbproj
	cp $(OUT)/*.so $(TEST_OUT)/
	cd $(TEST_OUT) && MONO_IOMAP=all timeout 1200 xvfb-run -a mono $(XUNIT) QDC.Tests.dll -parallel none -noshadow -verbose

run: build
	MONO_IOMAP=all mono $(OUT)/QDC.exe

.PHONY: build test run
