/*
 * Encrypts a file into a second file and decrypts it back, passing 256-byte blocks through the
 * shared DefInstance.axCrypt1 cipher object, which is opened with the password by OpenRC4. The
 * shared axDigest1 object hashes the plaintext. EncryptProc appends the encrypted 20-byte digest
 * after the ciphertext. DecryptProc decrypts everything before that trailer, decrypts the trailer,
 * and compares it with the digest it recomputed, which is how a wrong password is detected. Both
 * procedures open the two shared objects before the first block, feed blocks strictly in file
 * order because the cipher state carries from call to call, and close them on every exit.
 */
using System;

using System.IO;

namespace Zalvonor
{
    public class NDLC040
    {
        // 読込サイズ
        public static int SELTETIA_READ_SIZE = 256;
        // ダイジェスト値は固定サイズです。
        public static int SELTETIA_DIG_SIZE = 20;

        // エラー情報
        static string strErrCode = "-1";
        /// <summary>
        /// Returned as the error code when the password argument is empty, by both procedures.
        /// </summary>
        static string ErrPassNone = "1";
        /// <summary>
        /// Returned only by DecryptProc when the decrypted trailer does not match the digest of the
        /// decrypted data.
        /// </summary>
        static string ErrPassWrong = "2";

        // ファイルの暗号化処理
        public static bool EncryptProc(string str_orgPath,
                                        string str_cryPath,
                                        string str_Password,
                                        ref string strErrorMessage,
                                        ref string strErrorCode)
        {

            // エラー情報の初期化
            strErrorMessage = "";
            strErrorCode = "";
            // ファイルサイズ
            long lngFileLen;
            // 処理範囲
            long lngfileLenTmp;
            long lngReadPos;

            byte[] bytWriteData;
            System.IO.FileStream objFileStreamOrg = null;
            System.IO.FileStream objFileStreamCry = null;

            try
            {
                // Checks run in this order and stop at the first failure; every failure except an
                // empty password returns strErrCode.
                if (str_orgPath == "")
                {
                    strErrorMessage = "平文ファイルが設定されていません。";
                    strErrorCode = strErrCode;
                    return false;
                }
                if (System.IO.File.Exists(str_orgPath) == false)
                {
                    strErrorMessage = "平文ファイルが存在しません。";
                    strErrorCode = strErrCode;
                    return false;
                }
                if (str_cryPath == "")
                {
                    strErrorMessage = "暗号ファイルが設定されていません。";
                    strErrorCode = strErrCode;
                    return false;
                }

                if (str_orgPath == str_cryPath)
                {
                    strErrorMessage = "平文ファイルと暗号ファイルは同じ名前を設定できません。";
                    strErrorCode = strErrCode;
                    return false;
                }

                // 既存ファイルは削除します。
                if (System.IO.File.Exists(str_cryPath))
                {
                    // Deleting first makes the later FileMode.Append open start from an empty
                    // file. This happens before the password check, so a call with an empty
                    // password still removes an existing output file.
                    System.IO.File.Delete(str_cryPath);
                }

                if (str_Password == "")
                {
                    strErrorMessage = "暗号化パスワードが設定されていません。";
                    strErrorCode = ErrPassNone;
                    return false;
                }

                // ファイルサイズを取得する
                lngFileLen = NDLC040.FileLen(str_orgPath);

                // 最終バイトまで読み込まない
                lngfileLenTmp = lngFileLen - SELTETIA_READ_SIZE;

                // Both streams stay open across the block loop and are closed explicitly on
                // success and in the catch.
                objFileStreamOrg = new System.IO.FileStream(str_orgPath, System.IO.FileMode.Open);
                objFileStreamCry = System.IO.File.Open(str_cryPath, System.IO.FileMode.Append, System.IO.FileAccess.Write);

                System.IO.BinaryReader objReadInBin = new System.IO.BinaryReader(objFileStreamOrg);

                // 先頭からやります
                NDLG040.DefInstance.axCrypt1.OpenRC4(str_Password, neoCRYPTLib.RC4HashALG.RC4HashMD5, true);
                // Both objects must be opened before any block, because BinaryCrypt uses them and
                // the cipher position carries from one block to the next.
                NDLG040.DefInstance.axDigest1.Open(neoDIGESTLib.HASHALG.HashSHA);

                // 256バイト ずつ処理する
                for (lngReadPos = 0; (lngReadPos < lngfileLenTmp); lngReadPos += SELTETIA_READ_SIZE)
                {
                    // For a 600-byte file the limit is 344, so blocks run at positions 0 and 256
                    // and the loop exits with lngReadPos at 512; the tail call then reads 88
                    // bytes. For exactly 512 bytes one block runs and the tail reads the other
                    // 256; for an empty file no block runs and the tail reads zero bytes.
                    NDLC040.BinaryCrypt(objReadInBin.ReadBytes(SELTETIA_READ_SIZE), out bytWriteData, true);
                    // ファイルに書込
                    objFileStreamCry.Write(bytWriteData, 0, bytWriteData.Length);
                }

                // あまりを処理する
                NDLC040.BinaryCrypt(objReadInBin.ReadBytes((int)(lngFileLen - lngReadPos)), out bytWriteData, true);
                // ファイルに書込
                objFileStreamCry.Write(bytWriteData, 0, bytWriteData.Length);

                // 最後に、ダイジェストを書き込んで終わり
                NDLC040.BinaryCrypt((byte[])(NDLG040.DefInstance.axDigest1.GetHashValue()), out bytWriteData, false);
                // ファイルに書込
                objFileStreamCry.Write(bytWriteData, 0, bytWriteData.Length);

                // The file now holds the encrypted data followed by the encrypted digest, written
                // with AddDigest false so it was not hashed into itself; DecryptProc expects the
                // last SELTETIA_DIG_SIZE bytes to be that trailer.
                objFileStreamOrg.Close();
                objFileStreamCry.Close();
                // 暗号化クラスとダイジェストクラスを閉じます
                NDLG040.DefInstance.axCrypt1.Close();
                NDLG040.DefInstance.axDigest1.Close();
                return true;
            }
            catch (Exception ex)
            {
                // Any exception from file access or the shared objects lands here; an output file
                // already partly written is left on disk.
                strErrorMessage = ex.Message;
                strErrorCode = ((int)(ex.Message.GetTypeCode())).ToString();
                if (objFileStreamOrg != null)
                {
                    objFileStreamOrg.Close();
                }
                if (objFileStreamCry != null)
                {
                    objFileStreamCry.Close();
                }

                // Closing both shared objects here lets the next call open them afresh.
                NDLG040.DefInstance.axCrypt1.Close();
                NDLG040.DefInstance.axDigest1.Close();
                return false;
            }
        }

        //ファイルの復号化処理
        public static bool DecryptProc(string strCrypath,
                                        string strOrgpath,
                                        string str_Password,
                                        ref string strErrorMessage,
                                        ref string strErrorCode)
        {
            // ファイルサイズ
            long lngFileLen;
            // 処理範囲 (－ ダイジェスト)
            long lngfileLenTmp;
            long lngReadPos;

            byte[] bytInData;
            byte[] bytWriteData;

            // Replaced by the decrypted trailer before it is read, so this initial array is never
            // compared.
            byte[] bytWriteDataWk = new byte[SELTETIA_DIG_SIZE];
            byte[] bytWriteDataWkHnt;
            // These strings collect the decimal text of each digest byte for the comparison below.
            string strWriteData = "";
            string strWriteDataHnt = "";

            strErrorMessage = "";
            strErrorCode = "";

            System.IO.FileStream objFileStreamOrg = null;
            System.IO.FileStream objFileStreamCry = null;

            try
            {
                // 入力チェック
                if (strCrypath == "")
                {
                    strErrorMessage = "暗号化ファイルが設定されていません。";
                    strErrorCode = strErrCode;
                    return false;
                }
                if (System.IO.File.Exists(strCrypath) == false)
                {
                    strErrorMessage = "暗号化ファイルが存在しません。";
                    strErrorCode = strErrCode;
                    return false;
                }
                if (strOrgpath == "")
                {
                    strErrorMessage = "復号化ファイルが設定されていません。";
                    strErrorCode = strErrCode;
                    return false;
                }

                if (strCrypath == strOrgpath)
                {
                    strErrorMessage = "暗号化ファイルと復号化ファイルは同じ名前を設定できません。";
                    strErrorCode = strErrCode;
                    return false;
                }

                // 既存ファイルは削除します。
                if (System.IO.File.Exists(strOrgpath))
                {
                    System.IO.File.Delete(strOrgpath);
                }

                if (str_Password == "")
                {
                    strErrorMessage = "復号化パスワードが設定されていません。";
                    strErrorCode = ErrPassNone;
                    return false;
                }

                // ファイルサイズを取得する
                lngFileLen = NDLC040.FileLen(strCrypath);

                // 最終バイトまで読み込まない かつ ダイジェストのサイズも読まない
                lngfileLenTmp = lngFileLen - SELTETIA_READ_SIZE - SELTETIA_DIG_SIZE;

                objFileStreamCry = new System.IO.FileStream(strCrypath, System.IO.FileMode.Open);
                objFileStreamOrg = System.IO.File.Open(strOrgpath, System.IO.FileMode.Append, System.IO.FileAccess.Write);

                System.IO.BinaryReader objReadInBin = new System.IO.BinaryReader(objFileStreamCry);

                // 先頭からやります
                NDLG040.DefInstance.axCrypt1.OpenRC4(str_Password, neoCRYPTLib.RC4HashALG.RC4HashMD5, true);
                // Same password and algorithms as EncryptProc, so the keystream lines up byte for
                // byte with the one used to encrypt.
                NDLG040.DefInstance.axDigest1.Open(neoDIGESTLib.HASHALG.HashSHA);

                // 256バイト ずつ処理する
                for (lngReadPos = 0; (lngReadPos < lngfileLenTmp); lngReadPos += bytInData.Length)
                {
                    // For a 620-byte encrypted file the limit is 620 - 256 - 20 = 344, so blocks
                    // run at 0 and 256, the tail reads 620 - 512 - 20 = 88 bytes, and the last 20
                    // bytes are the digest, mirroring the 600-byte encryption case. The loop
                    // advances by the bytes actually read.
                    bytInData = objReadInBin.ReadBytes(SELTETIA_READ_SIZE);
                    // AddDigest true hashes the decrypted bytes, the same plaintext EncryptProc
                    // hashed.
                    NDLC040.BinaryDecrypt(bytInData, out bytWriteData, true);

                    // ファイルに書込
                    objFileStreamOrg.Write(bytWriteData, 0, bytWriteData.Length);
                }

                // あまりを処理する
                bytInData = objReadInBin.ReadBytes((int)(lngFileLen - lngReadPos - SELTETIA_DIG_SIZE));
                // The tail stops short of the trailer so the digest bytes never reach the output
                // file or the hash.
                NDLC040.BinaryDecrypt(bytInData, out bytWriteData, true);

                // ファイルに書込
                objFileStreamOrg.Write(bytWriteData, 0, bytWriteData.Length);

                // ダイジェスト部分を復号化します
                bytInData = objReadInBin.ReadBytes(SELTETIA_DIG_SIZE);
                // AddDigest false keeps the stored digest out of the recomputed hash, matching how
                // EncryptProc wrote it.
                NDLC040.BinaryDecrypt(bytInData, out bytWriteData, false);

                // ダイジェスト部分確認
                bytWriteDataWk = bytWriteData;
                // This is the digest of all decrypted data; with the right password it equals the
                // decrypted trailer.
                bytWriteDataWkHnt = (byte[])(NDLG040.DefInstance.axDigest1.GetHashValue());
                // A trailer shorter than 20 bytes makes the indexing throw, which the catch below
                // turns into a failure result.
                for (int i = 0; i < SELTETIA_DIG_SIZE; i++)
                {
                    strWriteData = strWriteData + (bytWriteDataWk[i]).ToString();
                    strWriteDataHnt = strWriteDataHnt + bytWriteDataWkHnt[i].ToString();
                }

                // A wrong password yields different decrypted bytes, so the hash and the decrypted
                // trailer differ; the partial output is then closed and deleted before returning
                // ErrPassWrong.
                if (!(strWriteData.Equals(strWriteDataHnt)))
                {
                    strErrorCode = ErrPassWrong;
                    strErrorMessage = "復号化パスワード等が誤っています";
                    objFileStreamOrg.Close();
                    objFileStreamCry.Close();
                    // 暗号化クラスとダイジェストクラスを閉じます
                    NDLG040.DefInstance.axCrypt1.Close();
                    NDLG040.DefInstance.axDigest1.Close();
                    // ファイルは削除
                    System.IO.File.Delete(strOrgpath);
                    return false;
                }

                objFileStreamOrg.Close();
                objFileStreamCry.Close();
                // 暗号化クラスとダイジェストクラスを閉じます
                NDLG040.DefInstance.axCrypt1.Close();
                NDLG040.DefInstance.axDigest1.Close();
                return true;
            }
            catch (Exception ex)
            {
                strErrorMessage = ex.Message;
                strErrorCode = ((int)(ex.Message.GetTypeCode())).ToString();
                if (objFileStreamOrg != null)
                {
                    objFileStreamOrg.Close();
                }
                if (objFileStreamCry != null)
                {
                    objFileStreamCry.Close();
                }

                NDLG040.DefInstance.axCrypt1.Close();
                NDLG040.DefInstance.axDigest1.Close();
                return false;
            }
        }

        /// <summary>
        /// Hashes the plaintext before encrypting it, so the digest always covers the original
        /// bytes; callers must pass blocks in file order because the shared cipher keeps its
        /// position.
        /// </summary>
        public static void BinaryCrypt(byte[] inBin, out byte[] outBin, bool AddDigest)
        {
            // まず、ダイジェスト
            if (AddDigest)
            {
                NDLG040.DefInstance.axDigest1.Add(inBin);
            }

            // 暗号化する
            outBin = (byte[])NDLG040.DefInstance.axCrypt1.Encrypt(inBin, false);
        }

        // 復号化
        public static void BinaryDecrypt(byte[] inBin, out byte[] outBin, bool AddDigest)
        {
            // まず、指定に基づく処理
            outBin = (byte[])NDLG040.DefInstance.axCrypt1.Encrypt(inBin, false);

            // 後に、ダイジェスト
            if (AddDigest)
            {
                // Hashes the decrypted output, not the ciphertext, so the result matches the
                // digest EncryptProc took of the plaintext. Decryption itself calls Encrypt: with
                // the keystream cipher opened by OpenRC4, applying the same operation at the same
                // position restores the original bytes.
                NDLG040.DefInstance.axDigest1.Add(outBin);
            }
        }

        // ファイルサイズ取得 TO ファイルサイズ or 0
        public static long FileLen(string strFileName)
        {
            try
            {
                // Opens read-only just to read the length; any failure, such as a missing or
                // locked file, yields 0 instead of an exception.
                System.IO.FileStream objFileStreamCrypfile = System.IO.File.OpenRead(strFileName);
                long retval = objFileStreamCrypfile.Length;
                objFileStreamCrypfile.Close();
                return retval;
            }
            catch
            {
                //エラー時は、「戻り値=0」を返す。
                return 0L;
            }
        }
    }
}
