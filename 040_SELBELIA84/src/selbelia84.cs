/*
 * Writes a fixed set of code rows into the N9010_CODETBL table over ODBC and reports the outcome
 * as a process exit code. Main refuses to run while another process with the same name is running,
 * calls UpdTable, and gets back an empty string on success or an exception message on failure.
 * UpdTable builds three parameterised commands once, then inside a single transaction selects each
 * key pair and either updates the existing row or inserts a new one. An error message is written
 * to a log file next to the executable, and a successful run deletes that file.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using System.Data.Odbc;

namespace SELBELIA84
{
    internal class SELBELIA84
    {
        // エラーログ出力ファイル名をセット
        private static readonly string ERR_LOG_FILE = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA84.err");

        // サービス種類情報構造体
        public struct ServiceSBT
        {
            public string strCodeKbn;   // コード区分
            public string strCodeItem;  // コード項目
            /// <summary>
            /// Holds the two key values that identify one row in N9010_CODETBL. All other columns
            /// of the row come from literals in the SQL text.
            /// </summary>
            public ServiceSBT(string CodeKbn, string CodeItem)
            {
                strCodeKbn = CodeKbn;
                strCodeItem = CodeItem;
            }
        }
        // Return値
        public enum Result
        {
            /// <summary>
            /// These values become the process exit code, so callers can test for zero.
            /// </summary>
            OK = 0,
            ERROR = 1
        }

        /// <summary>
        /// メイン処理
        /// </summary>
        /// <returns>0: 成功、 0以外: エラー</returns>
        private static int Main()
        {
            // An empty string means success throughout Main; any other text is the error to log.
            string strResult = string.Empty;

            // 二重起動のチェック
            if (System.Diagnostics.Process.GetProcessesByName(
                System.Diagnostics.Process.GetCurrentProcess().ProcessName).Length - 1 > 0)
            {
                // The process list includes the current process, so subtracting one counts only
                // the other copies. Any other copy means this run exits at once and leaves the log
                // file untouched.
                return (int)Result.ERROR;
            }

            // 更新処理
            try
            {
                // UpdTable catches failures inside its transaction itself. Errors raised before
                // that point, such as a bad connection string or a command that cannot be built,
                // reach this catch instead.
                strResult = UpdTable();
            }
            catch (Exception ex)
            {
                strResult = ex.Message;
            }

            // エラー結果のログ書き込み
            try
            {
                // File.Delete does not throw when the file is missing. After a successful run the
                // log file is therefore absent, and its presence shows that the last run failed.
                if (String.IsNullOrEmpty(strResult))
                {
                    // エラーメッセージが空文字なら、エラーログファイルを消しておく
                    File.Delete(ERR_LOG_FILE);
                }
                else
                {
                    // StreamWriter overwrites by default, so the file keeps only the latest error,
                    // written as the timestamp, a space and then the message.
                    using (StreamWriter strmErr = new StreamWriter(ERR_LOG_FILE))
                    {
                        strmErr.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "));
                        strmErr.Write(strResult);
                        strmErr.Flush();
                        strmErr.Close();
                    }
                }
            }
            catch (Exception) { }

            // 処理結果を判定して戻り値を返す
            if (!String.IsNullOrEmpty(strResult))
            {
                // The exit code follows the update result even if writing the log failed, because
                // the catch above swallows logging errors.
                return (int)Result.ERROR;
            }

            return (int)Result.OK;
        }

        /// <summary>
        /// 共通の更新処理
        /// </summary>
        /// <returns>エラー文字列</returns>
        private static string UpdTable()
        {
            // This stays empty unless the inner catch records an exception message.
            string strExceptionMsg = string.Empty;

            // ODBCのユーザDSNで接続するとき
            string strCnDsn = @"DSN=N_EntryDB";

            // サービス種類
            ServiceSBT[] sbtService = 
                new ServiceSBT[]{     // サービス種類コード
                        new ServiceSBT("4"   , "78" ),
                        new ServiceSBT("504" , "78" ),
                        new ServiceSBT("521" , "78" )
            };

            // The connection is created outside the try so that the finally block can dispose it
            // on every path.
            OdbcConnection odbcConn = new OdbcConnection();
            try
            {
                odbcConn.ConnectionString = strCnDsn;

                // This stays null until BeginTransaction succeeds.
                OdbcTransaction tran = null;
                // Each command is created once and reused for every entry; only its parameter
                // values change per iteration.
                OdbcCommand cmdQuery = MakeCmdQuery(odbcConn);
                OdbcCommand cmdUpdate = MakeCmdUpdate(odbcConn);
                OdbcCommand cmdInsert = MakeCmdInsert(odbcConn);
                try
                {
                    odbcConn.Open();
                    tran = odbcConn.BeginTransaction();
                    // A command on a connection with an open local transaction must be given that
                    // transaction before it runs.
                    cmdQuery.Transaction = tran;
                    cmdUpdate.Transaction = tran;
                    cmdInsert.Transaction = tran;

                    // The entries are processed in array order. For example, if a row with keys
                    // "504" and "78" exists it is updated, and if not it is inserted. Either way
                    // that key ends up with the same column values, and all three writes commit or
                    // roll back together.
                    foreach (ServiceSBT sbt in sbtService)
                    {
                        cmdQuery.Parameters["ICDKBN"].Value = sbt.strCodeKbn;
                        cmdQuery.Parameters["ICDITEM"].Value = sbt.strCodeItem;
                        OdbcDataReader odbcReader = cmdQuery.ExecuteReader();
                        if (odbcReader.HasRows)
                        {
                            cmdUpdate.Parameters["ICDKBN"].Value = sbt.strCodeKbn;
                            cmdUpdate.Parameters["ICDITEM"].Value = sbt.strCodeItem;
                            cmdUpdate.ExecuteNonQuery();
                        }
                        else
                        {
                            SetParamToCmdInsert(cmdInsert, sbt);
                            cmdInsert.ExecuteNonQuery();
                        }
                        // The reader is closed before the same query command runs again for the
                        // next entry.
                        odbcReader.Close();
                    }

                    // The commit runs only after every entry succeeds, so a failure on the third
                    // entry also undoes the first two.
                    tran.Commit();
                    odbcConn.Close();
                }
                catch (Exception e)
                {
                    // The message is returned to Main, which logs it and returns ERROR.
                    strExceptionMsg = e.Message;
                    // ロールバックを試みる
                    try
                    {
                        // Errors from the rollback or close are ignored so that the original
                        // failure message is the one reported.
                        tran.Rollback();
                        odbcConn.Close();
                    }
                    catch (Exception) { }
                }
            }
            finally
            {
                if (odbcConn != null) odbcConn.Dispose();
            }
            return strExceptionMsg;
        }

        /// <summary>
        /// サービス種別コードの取得コマンドの作成
        /// </summary>
        /// <param name="odbcConn">接続</param>
        /// <returns>コマンド</returns>
        private static OdbcCommand MakeCmdQuery(OdbcConnection odbcConn)
        {
            OdbcCommand cmdQuery = new OdbcCommand(" "
                + "SELECT "
                + "  N9010_CODEKBN, "	            // コード区分
                + "  N9010_CODEITEM, "	            // コード項目
                + "  N9010_CODEITEMNM, "	        // コード項目名称
                + "  N9010_CODEDATA, "	            // ケアコード
                + "  N9010_CODENUM, "	            // コードサブ番号
                + "  N9010_CODEKBNNM, "	            // ケアコード区分
                + "  N9010_CODEUPDYMD "
                + "FROM N9010_CODETBL "
                + " WHERE "
                + "       N9010_CODEKBN = ? "
                + "  AND N9010_CODEITEM = ?",
                odbcConn);
            // ODBC binds ? placeholders by position, so the parameters must be added in SQL order.
            // The names are used only to look the parameters up later.
            cmdQuery.Parameters.Add("ICDKBN", OdbcType.Text);
            cmdQuery.Parameters.Add("ICDITEM", OdbcType.Text);
            return cmdQuery;

        }

        /// <summary>
        /// サービス種別コードの挿入パラメータのセット
        /// </summary>
        /// <param name="cmdInsert">コマンド</param>
        /// <param name="sbt">サービス種別情報</param>
        private static void SetParamToCmdInsert(OdbcCommand cmdInsert, ServiceSBT sbt)
        {
            // Only the key columns are parameters; the remaining insert values are fixed in the
            // SQL.
            cmdInsert.Parameters["ICDKBN"].Value = sbt.strCodeKbn;
            cmdInsert.Parameters["ICDITEM"].Value = sbt.strCodeItem;
        }

        /// <summary>
        /// サービス種別コードの更新コマンドの作成
        /// </summary>
        /// <param name="odbcConn">接続</param>
        /// <returns>コマンド</returns>
        private static OdbcCommand MakeCmdUpdate(OdbcConnection odbcConn)
        {
            // The SET values match the insert literals, so an updated row and an inserted row end
            // up the same.
            OdbcCommand cmdUpdate = new OdbcCommand(" "
                + "UPDATE N9010_CODETBL "
                + "  SET N9010_CODEITEMNM= '地域通所介護',"
                + "  N9010_CODEDATA= '78',"
                + "  N9010_CODENUM= 0,"
                + "  N9010_CODEKBNNM= '',"
                + "  N9010_CODEUPDYMD= '20160411'"
                + "  WHERE "
                + "  N9010_CODEKBN = ?"
                + "  AND N9010_CODEITEM= ?",
                odbcConn
            );
            cmdUpdate.Parameters.Add("ICDKBN", OdbcType.Text);
            cmdUpdate.Parameters.Add("ICDITEM", OdbcType.Text);
            return cmdUpdate;
        }

        /// <summary>
        /// サービス種別コードの挿入コマンドの作成
        /// </summary>
        /// <param name="odbcConn">接続</param>
        /// <returns>コマンド</returns>
        private static OdbcCommand MakeCmdInsert(OdbcConnection odbcConn)
        {
            // There are seven columns but only the first two values are placeholders; they take
            // ICDKBN and ICDITEM in that order.
            OdbcCommand cmdInsert = new OdbcCommand(" "
                + "INSERT INTO N9010_CODETBL("
                + "  N9010_CODEKBN,"	            // コード区分
                + "  N9010_CODEITEM,"	            // コード項目
                + "  N9010_CODEITEMNM,"	        // コード項目名称
                + "  N9010_CODEDATA,"	            // ケアコード
                + "  N9010_CODENUM,"	            // コードサブ番号
                + "  N9010_CODEKBNNM,"	            // ケアコード区分
                + "  N9010_CODEUPDYMD)"
                + " VALUES(?,?,'地域通所介護', '78', 0,'','20160411')",
                odbcConn);
            cmdInsert.Parameters.Add("ICDKBN", OdbcType.Text);
            cmdInsert.Parameters.Add("ICDITEM", OdbcType.Text);
            return cmdInsert;
        }
    }
}
