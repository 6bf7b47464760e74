/*
 * Encrypts a file with AES under a key derived from a password, and decrypts such files back. The
 * encrypted file is a raw 16-byte IV followed by the ciphertext. The encrypt method writes that
 * layout and the decrypt method reads it, so both must use the same SHA-256 key derivation. Both
 * report failure by returning false and filling the two ref strings with a message and a code,
 * using the shared static code strings.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Zalvonor
{
    /// <summary>
    /// Holds only static members and keeps no per-call state, so the two methods can be called in
    /// any order.
    /// </summary>
    public class NDLC050
    {
        // ERRORとPASSNGの記憶情報
        private static string FILEERROR = "-1";
        /// <summary>
        /// Code returned when the password is an empty string.
        /// </summary>
        private static string NOPASSERR = "1";
        /// <summary>
        /// Code returned only by decryption when a CryptographicException is caught.
        /// </summary>
        private static string PASSNGERR = "2";

        /// <summary>
        /// 
        /// AES暗号化処理
        ///
        ///     AESアルゴリズムで暗号化処理を行う
        /// 
        /// </summary>
        /// <param name="strOrgPath">暗号化対象ファイル</param>
        /// <param name="strCryPath">出力先ファイル(暗号化)</param>
        /// <param name="strPassword">暗号化で使用するパスワード</param>
        /// <param name="strErrorMessage">エラー発生時 詳細</param>
        /// <param name="strErrorCode">エラー発生時 コード</param>
        /// <returns>
        /// true:正常終了:
        /// false:暗号化処理失敗時
        /// </returns>
        public static bool EncryptProcAES(string strOrgPath, string strCryPath, string strPassword,
            ref string strErrorMessage, ref string strErrorCode)
        {
            // 初期化
            FileStream fsOrg = null;
            FileStream fsCry = null;
            CryptoStream csCry = null;
            ICryptoTransform transform = null;
            // Created before the try block, so the provider is in place even on the early-return
            // validation paths.
            AesCryptoServiceProvider aes = new AesCryptoServiceProvider();
            int counter = 0;
            // Fixed 1 KB buffer. Files of any length are streamed through it rather than loaded
            // whole.
            byte[] bytes = new byte[1024];
            byte[] Key = null;
            byte[] IV = null;
            strErrorMessage = string.Empty;
            strErrorCode = string.Empty;
            // ファイルパラメータチェック
            try
            {
                // 暗号化対象ファイルが設定されていない場合
                if (string.Empty.Equals(strOrgPath))
                {
                    // Only an exact empty string matches here. A null path is not equal to empty
                    // and falls to the File.Exists check, which returns false for null.
                    strErrorMessage = "平文ファイルが設定されていません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // 暗号化対象が存在しない場合
                if (! System.IO.File.Exists(strOrgPath))
                {
                    strErrorMessage = "平文ファイルが存在しません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // 暗号ファイルが設定されていない場合
                if (string.Empty.Equals(strCryPath))
                {
                    strErrorMessage = "暗号ファイルが設定されていません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // 暗号化対象のファイルが同じ場合
                if (strOrgPath.Equals(strCryPath))
                {
                    // This is an ordinal string comparison, so two spellings of the same file,
                    // such as relative and absolute forms, are not caught here.
                    strErrorMessage = "平文ファイルと暗号ファイルは同じ名前を設定できません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // パスワードが設定されていない場合
                if (string.Empty.Equals(strPassword))
                {
                    strErrorMessage = "暗号化パスワードが設定されていません。";
                    // Like the other checks, this tests only for an empty string. A null password
                    // passes and later throws in GetBytes, which lands in the generic catch.
                    strErrorCode = NDLC050.NOPASSERR;
                    return false;
                }
                // 暗号ファイル・ファイルが存在する場合、削除する
                if (System.IO.File.Exists(strCryPath))
                {
                    // Deleted before any key work, so an existing output file is gone even if a
                    // later step throws.
                    System.IO.File.Delete(strCryPath);
                }

                // 暗号化用プロバイダの作成
                aes.BlockSize = 128;
                // Both values are overwritten in effect: assigning the 32-byte SHA-256 hash to
                // aes.Key below switches the provider to a 256-bit key.
                aes.KeySize = 128;
                // A fresh random IV is generated per call, so encrypting the same file twice with
                // the same password yields different output.
                aes.GenerateIV();
                IV = aes.IV;

                // 暗号化用のパスワード
                // SHA256でハッシュ化する
                Key = System.Text.Encoding.UTF8.GetBytes(strPassword);
                // The password's UTF-8 bytes are hashed to exactly 32 bytes, which is a valid AES
                // key length, whatever the password's length.
                Key = SHA256.Create().ComputeHash(Key);

                // 暗号化
                aes.Key = Key;

                // 暗号化クラス作成
                transform = aes.CreateEncryptor();

                // FileMode.Create truncates or creates the output. The first 16 bytes written are
                // the IV in the clear, ahead of any ciphertext.
                fsCry = new FileStream(strCryPath, FileMode.Create, FileAccess.Write);
                // IV情報を先頭に出力
                fsCry.Write(IV, 0, 16);

                // The CryptoStream wraps the file stream only after the IV has been written, so
                // the header is not encrypted.
                csCry = new CryptoStream(fsCry, transform, CryptoStreamMode.Write);
                fsOrg = new FileStream(strOrgPath, FileMode.Open, FileAccess.Read);

                // Copies in chunks of up to 1024 bytes. With the provider's default CBC mode and
                // PKCS7 padding, a 1000-byte input gives a 1024-byte file (16 IV + 1008
                // ciphertext), and a 1024-byte input gives 16 + 1040.
                while ((counter = fsOrg.Read(bytes, 0, bytes.Length)) > 0)
                {
                    csCry.Write(bytes, 0, counter);
                }

                // Closing the CryptoStream first flushes the final padded block and also closes
                // the file stream under it. The later fsCry.Close is then a no-op.
                csCry.Close();
                fsOrg.Close();
                fsCry.Close();
                transform.Dispose();
            }
            catch (Exception e)
            {
                strErrorMessage = e.Message;
                // e.Message is a string, so GetTypeCode yields TypeCode.String and the code is
                // always "18" for any caught exception, whatever its type.
                strErrorCode = ((int)e.Message.GetTypeCode()).ToString();
                try 
                {
                    // Each resource is released in its own try, so a failure closing one does not
                    // stop the others from being released.
                    if (csCry != null)
                    {
                        csCry.Close();
                    }
                }
                catch (Exception)
                {
                }
                try 
                {
                    if (fsOrg != null)
                    {
                        fsOrg.Close();
                    }
                }
                catch (Exception)
                {
                }
                try 
                {
                    if (fsCry != null)
                    {
                        fsCry.Close();
                    }
                }
                catch (Exception)
                {
                }
                try 
                {
                    if (transform != null)
                    {
                        transform.Dispose();
                    }
                }
                catch (Exception)
                {
                }
                // A partly written output file is left on disk on this path.
                return false;
            }
            return true;

        }


        /// <summary>
        /// 
        /// AES複合化処理
        ///
        ///     AESアルゴリズムで復号化処理を行う
        /// 
        /// </summary>
        /// <param name="strCryPath">復号化対象ファイル</param>
        /// <param name="strOrgPath">出力先ファイル(復号) </param>
        /// <param name="strPassword">暗号化で使用するパスワード</param>
        /// <param name="strErrorMessage">エラー発生時 詳細</param>
        /// <param name="strErrorCode">エラー発生時 コード</param>
        /// <returns>
        /// true:正常終了:
        /// false:復号化失敗時
        /// </returns>
        public static bool DecryptProcAES(string strCryPath, string strOrgPath, string strPassword,
            ref string strErrorMessage, ref string strErrorCode)
        {
            // 初期化
            FileStream fsCry = null;
            FileStream fsOrg = null;
            CryptoStream csOrg = null;
            ICryptoTransform transform = null;
            // Constructed outside the try, mirroring the encrypt method.
            AesCryptoServiceProvider aes = new AesCryptoServiceProvider();
            int counter = 0;
            byte[] bytes = new byte[1024];
            // Sized for the 16-byte IV header that the encrypt method writes at the start of the
            // file.
            byte[] iv = new byte[16];
            byte[] Key = null;
            strErrorMessage = string.Empty;
            strErrorCode = string.Empty;

            // ファイルパラメータチェック
            try
            {
                // 暗号化ファイルが設定されていない場合
                if (string.Empty.Equals(strCryPath))
                {
                    strErrorMessage = "暗号化ファイルが設定されていません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // 暗号化ファイルが存在しない場合
                if (! System.IO.File.Exists(strCryPath))
                {
                    strErrorMessage = "暗号化ファイルが存在しません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // Checks the output path, mirroring the plaintext-path check in encryption.
                if (string.Empty.Equals(strOrgPath))
                {
                    strErrorMessage = "復号化ファイルが設定されていません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // 暗号化ファイルと復号化ファイルが同じ場合
                if (strCryPath.Equals(strOrgPath))
                {
                    strErrorMessage = "暗号化ファイルと復号化ファイルは同じ名前を設定できません。";
                    strErrorCode = NDLC050.FILEERROR;
                    return false;
                }
                // パスワードが設定されていない場合
                if (string.Empty.Equals(strPassword))
                {
                    strErrorMessage = "復号化パスワードが設定されていません。";
                    strErrorCode = NDLC050.NOPASSERR;
                    return false;
                }

                // 復号化ファイルが存在する場合, 削除する
                if (System.IO.File.Exists(strOrgPath))
                {
                    // The old output file is removed up front, so it is lost even if decryption
                    // later fails.
                    System.IO.File.Delete(strOrgPath);
                }

                // 復号化用プロバイダの作成
                aes.BlockSize = 128;
                // As in encryption, the 32-byte hashed key assigned below makes the effective key
                // 256 bits.
                aes.KeySize = 128;

                // 暗号化用のパスワード
                // SHA256でハッシュ化する
                Key = System.Text.Encoding.UTF8.GetBytes(strPassword);
                // Must match the derivation in EncryptProcAES exactly. Any difference in encoding
                // or hash produces a different key and a failed or garbled decrypt.
                Key = SHA256.Create().ComputeHash(Key);

                // 復号化
                aes.Key = Key;

                // 暗号化ファイルから先頭16Byteを読み込む
                fsCry = new FileStream(strCryPath, FileMode.Open, FileAccess.Read);
                // Consumes the IV header, leaving fsCry positioned at the first ciphertext byte
                // for the loop below.
                fsCry.Read(iv, 0, 16);

                // ファイルからIVを設定
                aes.IV = iv;

                // 復号化クラス作成
                transform = aes.CreateDecryptor();

                // Truncates or creates the plaintext output, which the decrypting CryptoStream
                // writes through.
                fsOrg = new FileStream(strOrgPath, FileMode.Create, FileAccess.Write);
                csOrg = new CryptoStream(fsOrg, transform, CryptoStreamMode.Write);
                // 暗号化ファイルを読み込む
                while ((counter = fsCry.Read(bytes, 0, bytes.Length)) > 0)
                {
                    // Feeds ciphertext through the decryptor. Plaintext emerges one block behind,
                    // because the last block is held until the final padding is checked.
                    csOrg.Write(bytes, 0, counter);
                }

                // Padding is validated when the stream is closed. A wrong password usually throws
                // CryptographicException here rather than inside the loop.
                csOrg.Close();
                fsOrg.Close();
                fsCry.Close();
                transform.Dispose();

            }
            catch (CryptographicException)
            {
                // パスワードが間違っている場合など
                strErrorMessage = "復号化パスワード等が誤っています。";
                // Set for any CryptographicException, not only a wrong password. A corrupt or
                // truncated file produces the same message.
                strErrorCode = NDLC050.PASSNGERR;
                try 
                {
                    if (csOrg != null)
                    {
                        csOrg.Close();
                    }
                }
                catch (System.Exception)
                {}
                try 
                {
                    if (fsOrg != null)
                    {
                        fsOrg.Close();
                    }
                }
                catch (System.Exception)
                {}
                try 
                {
                    if (fsCry != null)
                    {
                        fsCry.Close();
                    }
                }
                catch (System.Exception)
                {}
                try 
                {
                    if (transform != null)
                    {
                        transform.Dispose();
                    }
                }
                catch (System.Exception)
                {}
                try 
                {
                    // Removes the partly written plaintext, so a failed decrypt leaves no output
                    // file behind on this path.
                    if (System.IO.File.Exists(strOrgPath))
                    {
                        System.IO.File.Delete(strOrgPath);
                    }
                }
                catch (System.Exception)
                {}
                return false;

            }
            catch (Exception e)
            {
                strErrorMessage = e.Message;
                // As in encryption, this is the string's TypeCode value, "18", whatever kind of
                // exception was caught.
                strErrorCode = ((int)e.Message.GetTypeCode()).ToString();
                try 
                {
                    if (csOrg != null)
                    {
                        csOrg.Close();
                    }
                }
                catch (System.Exception)
                {}
                try 
                {
                    if (fsOrg != null)
                    {
                        fsOrg.Close();
                    }
                }
                catch (System.Exception)
                {}
                try 
                {
                    if (fsCry != null)
                    {
                        fsCry.Close();
                    }
                }
                catch (System.Exception)
                {}
                try 
                {
                    if (transform != null)
                    {
                        transform.Dispose();
                    }
                }
                catch (System.Exception)
                {}
                // Unlike the cryptographic branch, this path does not delete the output file.
                return false;
            }
            // Reached only after every stream has closed without throwing, which means the final
            // padding check passed.
            return true;
        }


    }
}
