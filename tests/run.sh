#!/bin/bash
# 全プロジェクトをビルドし、テストを実行します（フォームのテストには DISPLAY が必要です）
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
RUNNER=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
DLLS=()
for p in */*.vbproj; do
  dotnet build "$p" -nologo -v q
  DLLS+=("$(dirname "$p")/bin/Debug/net48/$(basename "$p" .vbproj).dll")
done
mono "$RUNNER" "${DLLS[@]}" -parallel none
