#!/usr/bin/env bash
# Start: builds, serves the PartialReceiver stand-in on 127.0.0.1:PORT (8080 unless given), points the
# service at it through Mono's registry in run/registry and runs the service in the foreground from run/service.
set -e
cd "$(dirname "$0")/.."
port=${1:-8080}
run=$PWD/run
dotnet build tests
key=$run/registry/LocalMachine/software/pcinforeporter
rm -rf "$run"
mkdir -p "$key"
cp -r src/bin/Debug/net48 "$run/service"
cp /usr/lib/mono/4.5/mono-service.exe "$run/service/"
echo "<values><value name=\"ip_server\" type=\"string\">127.0.0.1:$port</value></values>" > "$key/values.xml"
mono stubs/PartialReceiver/bin/Debug/net48/PartialReceiver.exe "$port" 2.0.0.0 stubs/PcInfoReporter/bin/Debug/net48 > "$run/server.log" &
trap "kill $!" EXIT
until grep -q listening "$run/server.log"; do sleep 0.2; done
export MONO_REGISTRY_PATH=$run/registry MONO_IOMAP=all
mono "$run/service/mono-service.exe" -l:"$run/service.lock" "$run/service/PcInfoReporterUpdater.exe"
