# One command builds every part into bin/: the native stand-ins with gcc, then the .NET projects.
BIN := $(CURDIR)/bin
NATIVE := $(wildcard stubs/*/Makefile)

.PHONY: all native dotnet test
all: native dotnet

native:
	@mkdir -p $(BIN)
	@for m in $(NATIVE); do $(MAKE) -s -C $$(dirname $$m) BIN=$(BIN) || exit 1; done

dotnet:
	dotnet build All.sln -v q -nologo

test: all
	dotnet test All.sln --no-build -v q -nologo
