#!/bin/sh
# メモ（extention の小さな道具）：引数をひとつの行にして、いまのフォルダの memo.txt に書き足します
echo "$*" >> memo.txt
