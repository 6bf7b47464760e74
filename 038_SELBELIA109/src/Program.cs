/*
 * Updates the message text of fixed error codes in the N1040_ERRORCDTBL table through the ODBC
 * data source N_DensoDB, and reports the outcome as an exit code plus an error log file. Main
 * refuses to run a second copy, calls N1040_DBSetup, then deletes or rewrites the log depending on
 * whether an error message came back. N1040_DBSetup builds a SELECT and an UPDATE command on one
 * connection and runs both for each code inside a single transaction. It turns any exception into
 * the returned message, so an empty string means success.
 */
namespace SELBELIA109
{
    using System;
    using System.Data.Odbc;
    using System.Diagnostics;
    using System.IO;

    internal class SELBELIA109
    {
        /// <summary>
        /// The numeric values are the process exit codes that Main returns.
        /// </summary>
        public enum Result
        {
            OK = 0,
            ERROR = 1
        }

        /// <summary>
        /// エラーコード定義用構造体の型を定義する
        /// </summary>
        public struct ErrListMtrx
        {
            /// <summary>
            /// strErrCD is matched against N1040_NGERRORCD, and strErrIF is the text written into
            /// N1040_NGERRORIF.
            /// </summary>
            public string strErrCD;
            public string strErrIF;

            public ErrListMtrx(string ErrCD, string ErrIF)
            {
                this.strErrCD = ErrCD;
                this.strErrIF = ErrIF;
            }
        }

        /// <summary>
        /// エラーログ定数
        /// </summary>
        private static readonly string ERR_LOG_FILE = 
                                       Path.Combine(
                                           AppDomain.CurrentDomain.BaseDirectory, "SELBELIA109.err");

        /// <summary>
        /// エントリポイント
        /// </summary>
        /// <returns>終了コード(0:正常 1:異常)</returns>
        private static int Main()
        {
            string errMsg = string.Empty;
            // Process names carry no path or extension, so any other running process with the same
            // name counts; the second copy returns 1 without touching the database or the log.
            if (Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1)
            {
                return (int)Result.ERROR;
            }
            try
            {
                // DB設定開始
                errMsg = N1040_DBSetup();
            }
            catch (Exception err)
            {
                // DB設定エラー
                errMsg = err.Message;
            }

            // Exceptions from deleting or writing the log are swallowed, so a log failure never
            // changes the exit code.
            try
            {
                // エラーログ出力
                if (string.IsNullOrEmpty(errMsg))
                {
                    // On success, a log left by an earlier failed run is removed; File.Delete does
                    // not throw when the file is absent.
                    File.Delete(ERR_LOG_FILE);
                }
                else
                {
                    // エラーログファイルオープン(UNICODE)
                    using (StreamWriter sw = new StreamWriter(ERR_LOG_FILE))
                    {
                        // The entry is the timestamp, a space, then the message, with no newline;
                        // StreamWriter(path) overwrites the file rather than appending.
                        sw.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "));
                        sw.Write(errMsg);
                        sw.Flush();
                        sw.Close();
                    }
                }
            }
            catch (Exception)
            {
                // エラー発生時は終了
            }

            // The exit code depends only on errMsg, not on whether the log could be written.
            return (!string.IsNullOrEmpty(errMsg)) ? (int)Result.ERROR : (int)Result.OK;
        }

        /// <summary>
        /// N1040_ERRORCDTBLにUPDATE処理を行う
        /// </summary>
        /// <returns>エラーメッセージ</returns>
        private static string N1040_DBSetup()
        {
            string errMsg = string.Empty;

            // DB接続
            string connectionString = "DSN=N_DensoDB";
            // 定義更新リスト
            ErrListMtrx[] ErrList = {
                new ErrListMtrx("N30102", "データ送信電文の添付ファイル名の拡張子（”CSV”または”ZIP”）が誤っています。"),
                new ErrListMtrx("N30104", "データ送信電文の添付ファイル拡張子が”ZIP”の時、拡張子を除く添付ファイル名の桁数が規定桁（半角２０桁）を超えています。")
            };

            // ODBC コネクション クラス
            using (OdbcConnection odbcConn = new OdbcConnection())
            {
                // コネクション接続文字列 設定
                odbcConn.ConnectionString = connectionString;

                // Stays null until BeginTransaction succeeds; if Open throws, the Rollback in the
                // catch fails on null, the inner catch swallows that, and the original message is
                // kept.
                OdbcTransaction odbcTran = null;
                // SELECTコマンド設定
                OdbcCommand cmdQuery = MakeCmdQuery(odbcConn);
                // UPDATEコマンド設定
                OdbcCommand cmdUpdate = MakeCmdUpdate(odbcConn);
                try
                {
                    // DB接続開始
                    odbcConn.Open();
                    // Transaction 設定
                    odbcTran = odbcConn.BeginTransaction();
                    cmdQuery.Transaction = odbcTran;
                    cmdUpdate.Transaction = odbcTran;

                    // All updates share one transaction, so either every matching row is updated
                    // at commit, or none are when any exception occurs.
                    foreach (ErrListMtrx errItem in ErrList)
                    {
                        //取得クエリ実行
                        cmdQuery.Parameters["NGERRORCD"].Value = errItem.strErrCD;
                        // OdbcDataReader 作成
                        OdbcDataReader reader = cmdQuery.ExecuteReader();
                        // The reader is used only as an existence check; row contents are never
                        // read.
                        if (reader.HasRows)
                        {
                            //更新パラメータ設定
                            SetParamToCmd(cmdUpdate, errItem);
                            //更新クエリ実行
                            cmdUpdate.ExecuteNonQuery();
                        }
                        // クローズ
                        reader.Close();
                    }
                    // DB更新確定
                    odbcTran.Commit();
                    // DB切断
                    odbcConn.Close();
                }
                catch (Exception err)
                {
                    // エラー発生時エラーメッセージ取得
                    errMsg = err.Message;
                    try
                    {
                        // ロールバック
                        odbcTran.Rollback();
                        odbcConn.Close();
                    }
                    catch (Exception)
                    {
                        ;
                    }
                }
            }
            return errMsg;
        }

        /// <summary>
        /// コマンドにパラメータを設定
        /// </summary>
        /// <param name="cmd">パラメータを設定するコマンド</param>
        /// <param name="errItem">パラメータ</param>
        private static void SetParamToCmd(OdbcCommand cmd, ErrListMtrx errItem)
        {
            // Parameters are found by name here, so the order of these two assignments does not
            // matter; binding order is fixed in MakeCmdUpdate.
            cmd.Parameters["NGERRORCD"].Value = errItem.strErrCD;
            cmd.Parameters["NGERRORIF"].Value = errItem.strErrIF;
        }

        /// <summary>
        /// コマンド インスタンスを作成(取得)
        /// </summary>
        /// <param name="odbcConn">取得対象のコネクション</param>
        /// <returns>取得コマンド インスタンス</returns>
        private static OdbcCommand MakeCmdQuery(OdbcConnection odbcConn)
        {
            // SQL組み立て
            string cmdText = @" SELECT   *" +
                             @"   FROM N1040_ERRORCDTBL" +
                             @"  WHERE" +
                             @"        N1040_NGERRORCD = ?";

            // OdbcCommand クラス
            OdbcCommand cmd = new OdbcCommand(cmdText, odbcConn);
            // SQLパラメータ宣言
            cmd.Parameters.Add("NGERRORCD", OdbcType.Text);
            // The same command is reused for every code, with only the parameter value changed
            // before each ExecuteReader.
            return cmd;
        }

        /// <summary>
        /// コマンド インスタンスを作成(更新)
        /// </summary>
        /// <param name="odbcConn">更新対象のコネクション</param>
        /// <returns>更新コマンド インスタンス</returns>
        private static OdbcCommand MakeCmdUpdate(OdbcConnection odbcConn)
        {
            // SQL組み立て
            string cmdText = @" UPDATE N1040_ERRORCDTBL" +
                             @"   SET N1040_NGERRORIF = ?" +
                             @"   WHERE" +
                             @"   N1040_NGERRORCD = ?";

            // OdbcCommand クラス
            OdbcCommand cmd = new OdbcCommand(cmdText, odbcConn);
            // SQLパラメータ宣言
            cmd.Parameters.Add("NGERRORIF", OdbcType.Text);
            // ODBC binds ? placeholders by position, not by name, so NGERRORIF must be added
            // before NGERRORCD to match SET before WHERE; swapped, the code would be written as
            // the text and the text used as the key.
            cmd.Parameters.Add("NGERRORCD", OdbcType.Text);
            return cmd;
        }
    }
}
