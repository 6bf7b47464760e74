/*
 * Encrypts FILE to FILE.cry with the static NDLC040.EncryptProc, then decrypts that file to
 * FILE.dec with the same password, printing each result with its code and message.
 */
using System;
using Zalvonor;

// 例: ./run.sh NDLC040Example 元ファイル パスワード
// ホストプログラムと同じ呼び出しで 元ファイル.cry に暗号化し、元ファイル.dec に復号して、戻り値とコードを表示する。
internal static class NDLC040Example
{
    private static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.WriteLine("usage: NDLC040Example FILE PASSWORD");
            return 2;
        }
        string msg = string.Empty, code = string.Empty;
        bool ok = NDLC040.EncryptProc(args[0], args[0] + ".cry", args[1], ref msg, ref code);
        Console.WriteLine("EncryptProc: {0} code=[{1}] message=[{2}]", ok, code, msg);
        // msg and code go back in still holding the encrypt call's values, and the exit code
        // depends only on the decrypt result.
        ok = NDLC040.DecryptProc(args[0] + ".cry", args[0] + ".dec", args[1], ref msg, ref code);
        Console.WriteLine("DecryptProc: {0} code=[{1}] message=[{2}]", ok, code, msg);
        return ok ? 0 : 1;
    }
}
