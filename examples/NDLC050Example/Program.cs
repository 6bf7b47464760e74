/*
 * Encrypts FILE to FILE.enc with the static NDLC050.EncryptProcAES, then decrypts it to FILE.dec
 * with the same password, printing each result with its code and message.
 */
using System;
using Zalvonor;

// 例: ./run.sh NDLC050Example 元ファイル パスワード
// ホストプログラムと同じ呼び出しで 元ファイル.enc に暗号化し、元ファイル.dec に復号して、戻り値とコードを表示する。
internal static class NDLC050Example
{
    private static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.WriteLine("usage: NDLC050Example FILE PASSWORD");
            return 2;
        }
        string msg = string.Empty, code = string.Empty;
        bool ok = NDLC050.EncryptProcAES(args[0], args[0] + ".enc", args[1], ref msg, ref code);
        Console.WriteLine("EncryptProcAES: {0} code=[{1}] message=[{2}]", ok, code, msg);
        // msg and code are reused by ref from the encrypt call, and the exit code depends only on
        // whether the decrypt succeeded.
        ok = NDLC050.DecryptProcAES(args[0] + ".enc", args[0] + ".dec", args[1], ref msg, ref code);
        Console.WriteLine("DecryptProcAES: {0} code=[{1}] message=[{2}]", ok, code, msg);
        return ok ? 0 : 1;
    }
}
