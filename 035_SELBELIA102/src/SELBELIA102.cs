/// <summary>
/// バッチ処理コマンド　SELBELIA102_DBSetup
/// </summary>
/// <remarks>
///  //レセプト電子データ審査対象明細表（障害）のサービスの追加に伴い
///  //N1030_DATASBTTBLに障害用の明細表一覧情報、明細表情報
///  //審査結果票一覧情報、審査結果票情報を追加する
/// </remarks>

namespace SELBELIA102
{
    using System;
    using System.Data.Odbc;
    using System.Diagnostics;
    using System.IO;


    /// <summary>
    /// バッチ処理実行クラス（障害用に作成）
    /// </summary>
    internal class SELBELIA102
    {
        /// <summary>
        /// 終了コード
        /// </summary>
        public enum Result
        {
            /// <summary>
            /// Main casts these to int and returns them as the process exit code: OK only when the
            /// table setup produced no error message, ERROR for a duplicate running instance or any
            /// failure.
            /// </summary>
            OK = 0,
            ERROR = 1
        }

        /// <summary>
        /// エラーログファイル
        /// </summary>
        private static readonly string ERR_LOG_FILE =
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA102.err");

        /// <summary>
        /// One row to upsert into N1030_DATASBTTBL: the key code, its display name and the
        /// print-use division value. SetParamToCmd copies its three fields into same-named command
        /// parameters.
        /// </summary>
        public struct ServiceSBT
        {
            public string strDataBt;
            public string strDatasBtnm;
            public string strPrintUserKbn;
            public ServiceSBT(string DataBt, string DatasBtnm, string UserKbn)
            {
                this.strDataBt = DataBt;
                this.strDatasBtnm = DatasBtnm;
                this.strPrintUserKbn = UserKbn;
            }
        }

        /// <summary>
        /// バッチ処理実行
        /// </summary>
        /// <returns>終了コード</returns>
        private static int Main()
        {
            string errMsg = string.Empty;

            // The process list includes this process itself, so a count above one means another
            // instance with the same name is already running; the run then stops with ERROR before
            // touching the database or the error log.
            if (Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length - 1 > 0)
            {
                return (int)Result.ERROR;
            }

            try
            {
                // N1030_DBSetup returns an empty string on success and a message on handled
                // failure; this catch also turns anything thrown outside its own handler into a
                // message.
                errMsg = N1030_DBSetup();
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
            }

            try
            {
                // On success any error log left by an earlier run is removed, so the file exists
                // only after a failed run.
                if (string.IsNullOrEmpty(errMsg))
                {
                    File.Delete(SELBELIA102.ERR_LOG_FILE);
                }
                else
                {
                    // The writer is opened without append, so each failure replaces the previous
                    // log with one timestamped line.
                    using (StreamWriter sr = new StreamWriter(SELBELIA102.ERR_LOG_FILE))
                    {
                        sr.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "));
                        sr.Write(errMsg);
                        sr.Flush();
                        sr.Close();
                    }
                }
            }
            catch (Exception)
            {
                // 握りつぶす
            }

            // The exit code depends only on errMsg, so a failure while writing or deleting the log
            // does not change it.
            if (!string.IsNullOrEmpty(errMsg))
            {
                return (int)Result.ERROR;
            }
            else
            {
                return (int)Result.OK;
            }
        }

        /// <summary>
        /// N1030_DATASBTTBL更新01
        /// </summary>
        private static string N1030_DBSetup()
        {
            string errMsg = string.Empty;

            // All eight rows use print-use division "0". They are applied in array order inside
            // one transaction.
            ServiceSBT[] dataSet = new ServiceSBT[]{
                                                    new ServiceSBT("B81","二次審査結果票情報", "0"),
                                                    new ServiceSBT("B82","二次審査結果一覧情報", "0"),
                                                    new ServiceSBT("E81","二次審査結果票情報", "0"),
                                                    new ServiceSBT("E82","二次審査結果一覧情報", "0"),
                                                    new ServiceSBT("B7M","審査対象明細表", "0"),
                                                    new ServiceSBT("B7N","審査対象明細表情報", "0"),
                                                    new ServiceSBT("E7M","審査対象明細表", "0"),
                                                    new ServiceSBT("E7N","審査対象明細表情報", "0")
                                                    };

            using (OdbcConnection odbcConn = new OdbcConnection())
            {
                odbcConn.ConnectionString = "DSN=N_DensoDB";

                OdbcTransaction tran = null;
                // The three commands are built once with their parameters declared. Each loop pass
                // only replaces the parameter values.
                OdbcCommand cmdQuery = SELBELIA102.MakeCmdQuery(odbcConn);
                OdbcCommand cmdUpdate = SELBELIA102.MakeCmdUpdate(odbcConn);
                OdbcCommand cmdInsert = SELBELIA102.MakeCmdInsert(odbcConn);
                try
                {
                    odbcConn.Open();
                    // A single transaction wraps every row. Either all eight inserts or updates
                    // commit together, or the rollback below undoes the ones already done.
                    tran = odbcConn.BeginTransaction();

                    cmdQuery.Transaction = tran;
                    cmdUpdate.Transaction = tran;
                    cmdInsert.Transaction = tran;

                    foreach (ServiceSBT data in dataSet)
                    {
                        cmdQuery.Parameters["DATASBT"].Value = data.strDataBt;
                        OdbcDataReader rdrQuery = cmdQuery.ExecuteReader();

                        // This makes an upsert keyed on the code. For example, if a row for "B81"
                        // already exists, it is rewritten by the UPDATE. Otherwise a new row is
                        // inserted with the same values.
                        if (rdrQuery.HasRows)
                        {
                            SELBELIA102.SetParamToCmd(cmdUpdate, data);
                            cmdUpdate.ExecuteNonQuery();
                        }
                        else
                        {
                            SELBELIA102.SetParamToCmd(cmdInsert, data);
                            cmdInsert.ExecuteNonQuery();
                        }

                        // The reader is closed at the end of each pass, before the query command
                        // runs again for the next code.
                        rdrQuery.Close();
                    }

                    tran.Commit();
                    odbcConn.Close();

                }
                catch (Exception ex)
                {
                    // The message becomes the method's result. If Open failed, tran is still null,
                    // and the resulting exception from Rollback is caught by the inner handler
                    // along with any close failure.
                    errMsg = ex.Message;
                    try
                    {
                        tran.Rollback();
                        odbcConn.Close();
                    }
                    catch (Exception)
                    {
                        // do nothing
                    }
                }
            }

            // An empty string means all rows were committed.
            return errMsg;
        }


        /// <summary>
        /// 該当のDATASBT取得用のOdbcCommandを作ります。
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeCmdQuery(OdbcConnection odbcConn)
        {

            // Only the presence of a matching row is used, via HasRows. The selected columns are
            // never read.
            string strSql
                = @" SELECT "
                + "  * "
                + "  FROM N1030_DATASBTTBL "
                + " WHERE "
                + "       N1030_DATASBT = ?";

            OdbcCommand cmd = new OdbcCommand(strSql, odbcConn);
            // ODBC placeholders are positional, so the single ? binds to this one parameter.
            cmd.Parameters.Add("DATASBT", OdbcType.Text);

            return cmd;

        }

        /// <summary>
        /// 各パラメータをコマンドにセットします
        /// </summary>
        /// <param name="cmd"></param>
        /// <param name="sbt"></param>
        private static void SetParamToCmd(OdbcCommand cmd, ServiceSBT sbt)
        {
            // Values are set by name, so the command must declare all three names. That is why
            // this is used only for the update and insert commands, never the query.
            cmd.Parameters["DATASBT"].Value = sbt.strDataBt;
            cmd.Parameters["DATASBTNM"].Value = sbt.strDatasBtnm;
            cmd.Parameters["PRINTUSEKBN"].Value = sbt.strPrintUserKbn;
        }

        /// <summary>
        /// データ更新用のOdbcCommandを作ります。
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeCmdUpdate(OdbcConnection odbcConn)
        {

            // Besides the name and print-use division, every other column is reset to the same
            // fixed values the INSERT uses. An updated row ends up identical to a freshly inserted
            // one.
            string strSql
                = " UPDATE N1030_DATASBTTBL "
                + "  SET N1030_EXCELTEMP= ''," // デフォルト値は半角スペースなので、''を格納
                + "   N1030_DATASBTNM= ?,"
                + "   N1030_PRINTUSEKBN= ?,"
                + "   N1030_CONVUSEKBN= '0',"
                + "   N1030_RECSIZE= 0,"
                + "   N1030_SYSUSERID= 'NAA01',"
                + "   N1030_SYSREGDATE= #2018/05/21 00:00:00#,"
                + "   N1030_SYSUPDDATE= #2018/05/21 00:00:00#,"
                + "   N1030_DUMMY= '障害者総合支援の審査基準の見直し対応'"
                + "   WHERE "
                + "  N1030_DATASBT = ?";

            OdbcCommand cmd = new OdbcCommand(strSql, odbcConn);
            // The order of Add must match the order of the ? marks: name, print-use division, then
            // the key in the WHERE clause. Adding them in a different order would bind the key to
            // the wrong placeholder.
            cmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            cmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);
            cmd.Parameters.Add("DATASBT", OdbcType.Text);

            return cmd;

        }

        /// <summary>
        /// データ追加用のOdbcCommandを作ります。
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeCmdInsert(OdbcConnection odbcConn)
        {

            // Only the first, second and fourth values are placeholders. The remaining columns get
            // the same literals as in the UPDATE.
            string strSql
                = " INSERT INTO N1030_DATASBTTBL"
                + "("
                + "   N1030_DATASBT,"
                + "   N1030_DATASBTNM,"
                + "   N1030_EXCELTEMP,"
                + "   N1030_PRINTUSEKBN,"
                + "   N1030_CONVUSEKBN,"
                + "   N1030_RECSIZE,"
                + "   N1030_SYSUSERID,"
                + "    N1030_SYSREGDATE,"
                + "    N1030_SYSUPDDATE,"
                + "    N1030_DUMMY)"
                + " VALUES"
                + "(?,?,'',?,'0',0,'NAA01',#2018/05/21 00:00:00#,#2018/05/21 00:00:00#,'障害者総合支援の審査基準の見直し対応')";


            OdbcCommand cmd = new OdbcCommand(strSql, odbcConn);
            // Here the order is key, name, then print-use division, matching the three ? marks in
            // VALUES. This differs from the update command's order.
            cmd.Parameters.Add("DATASBT", OdbcType.Text);
            cmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            cmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);

            return cmd;

        }

    }
}
