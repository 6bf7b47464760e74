/*
 * user32.dll の代替 (stand-in): DisableProcessWindowsGhosting だけ。
 * Windows では応答の無いウィンドウの「ゴースト」表示を止める。ここにその仕組みは無いので、
 * 何も変えずに戻る。
 * ビルド: layout/Layout.csproj が out/libuser32.so にする。
 */
void DisableProcessWindowsGhosting(void)
{
}
