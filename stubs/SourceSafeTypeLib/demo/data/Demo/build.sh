#!/bin/sh
# The demo build: shows the version that the server stamped and the sources it fetched.
grep AssemblyVersion AssemblyInfo.vb
cat Lib/Class1.vb
echo "Build of Demo done."
