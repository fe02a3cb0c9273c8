#!/usr/bin/env bash
# Runs examples/ (KHData, AzureFunctions and NetworkSecurity as a caller uses them) against the
# stand-ins: a database "example" with one document in .run/example/share, a console whose sam.ini
# names it, and Azurite.
set -euo pipefail
cd "$(dirname "$0")/.."
RUN="$PWD/.run/example"
export MONO_IOMAP=all
log=$(dotnet build examples/Example.csproj -v q -nologo) || { echo "$log" >&2; exit 1; }
scripts/services.sh start
mkdir -p "$RUN/share"
echo "example document" >"$RUN/share/letter.docx"
scripts/services.sh createdb example
su postgres -c "psql -q -p ${KH_PG_PORT:-5499} -d example -v file='$RUN/share/letter.docx'" <<<"INSERT INTO dbo.Documents (MatterUniqueID, FilePath) VALUES (10, :'file'); INSERT INTO dbo.Handlers VALUES ('UH', 'Una Handler');"
scripts/services.sh console example "$RUN/evlavel"
mono examples/bin/Debug/net48/Example.exe "$RUN/checkouts"
