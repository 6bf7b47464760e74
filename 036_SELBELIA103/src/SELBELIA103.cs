/*
 * Runs as a console entry point that upserts a fixed set of data-kind rows into an ODBC table and
 * records the outcome in an error file next to the executable. Main refuses to run if another
 * process with the same name is alive, then calls N1030_DBSetup. That method returns an empty
 * string on success or an exception message on failure. It builds three parameterized commands on
 * one connection, opens a transaction, and for each ServiceSBT entry runs the SELECT and then
 * either the UPDATE or the INSERT, committing all entries together. The returned message decides
 * whether the error file is deleted or rewritten and whether the exit code is 0 or 1.
 */
using System;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;

namespace SELBELIA103
{
    class SELBELIA103
    {
        //---保存情報
        public struct ServiceSBT
        {
            /// <summary>
            /// The row key, bound to the DATASBT parameter of all three commands.
            /// </summary>
            public string strDataBt;
            public string strDatasBtnm;
            /// <summary>
            /// Bound to the PRINTUSEKBN parameter of both the UPDATE and the INSERT; the single
            /// entry passes "0".
            /// </summary>
            public string strPrintUserKbn;

            public ServiceSBT(string DataBt,string DatasBtnm,string UserKbn)
            {
                strDataBt = DataBt;
                strDatasBtnm = DatasBtnm;
                strPrintUserKbn = UserKbn;
            }
        }

        //---定数
        private static readonly string ERR_LOG_FILE = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA103.err");

        /// <summary>
        /// Cast to the process exit code, so OK gives 0 and ERROR gives 1.
        /// </summary>
        public enum Result { OK, ERROR };

        //--------------------------------------------------------------
        // 機　能： 本処理実行
        // 返　値： 0:成功 以外：失敗
        // 引　数： なし
        // 備　考：
        //--------------------------------------------------------------
        private static int Main()
        {
            string strlogmsg = string.Empty;

            // GetProcessesByName includes the current process, so a count of 2 or more means
            // another instance is running; this one then exits with 1 without touching the
            // database or the error file.
            if (Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length - 1 > 0)
            {
                return (int)Result.ERROR;
            }

            try
            {
                //---サービス種類情報のデータ登録
                strlogmsg = N1030_DBSetup();
            }
            catch (Exception ex)
            {
                // Any exception escaping N1030_DBSetup becomes a message, so it is logged and
                // reported the same way as a database error.
                strlogmsg = ex.Message;
            }

            //------エラーファイル
            try
            {
                // An empty message means success, so any error file left by an earlier failing run
                // is removed; File.Delete does not throw when the file is absent.
                if (String.IsNullOrEmpty(strlogmsg))
                {
                    File.Delete(ERR_LOG_FILE);
                }
                else
                {
                    // StreamWriter without an append flag overwrites, so the file holds only the
                    // latest failure, prefixed by a timestamp.
                    using (var sw = new StreamWriter(ERR_LOG_FILE))
                    {
                        sw.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "));
                        sw.Write(strlogmsg);
                        sw.Flush();
                        sw.Close();
                    }
                }
            }
            catch (Exception)
            { }

            // The exit code follows the message alone, because failures while writing or deleting
            // the error file are swallowed above.
            if (!String.IsNullOrEmpty(strlogmsg)) return (int)Result.ERROR;

            return (int)Result.OK;
        }

        //---DB
        static private string N1030_DBSetup()
        {
            //---返却用メッセージ
            string strMsg = string.Empty;
            //---DB接続文字列
            string strDB = "DSN=N_DensoDB";

            //---Insert・Update用データ一式
            ServiceSBT[] Data = new ServiceSBT[]
            {
                new ServiceSBT("295", "受給者認定情報", "0"),
            };


            //---OdbcConnectionオブジェクト
            using (OdbcConnection odbcConn = new OdbcConnection())
            {
                try
                {
                    // Only the connection string is set here; the commands below are built on the
                    // still-closed connection, which is opened in the inner try.
                    odbcConn.ConnectionString = strDB;

                    //トランザクション
                    OdbcTransaction odbcTran = null;

                    //SELECT句作成
                    OdbcCommand odbcCmdQuery = MakeCmdQuery(odbcConn);
                    //UPDATE句作成
                    OdbcCommand odbcCmdUpdate = MakeCmdUpdate(odbcConn);
                    //INSERT句作成
                    OdbcCommand odbcCmdInsert = MakeCmdInsert(odbcConn);

                    try
                    {
                        //OdbcConnectionを開く
                        odbcConn.Open();

                        //トランザクション開始
                        odbcTran = odbcConn.BeginTransaction();

                        // ODBC requires every command run while a transaction is pending on the
                        // connection to be enlisted in it; without these assignments ExecuteReader
                        // and ExecuteNonQuery would throw.
                        odbcCmdQuery.Transaction = odbcTran;
                        odbcCmdUpdate.Transaction = odbcTran;
                        odbcCmdInsert.Transaction = odbcTran;

                        //配列処理
                        foreach (var data in Data)
                        {
                            //データのクエリ
                            odbcCmdQuery.Parameters["DATASBT"].Value = data.strDataBt;
                            // The reader serves only for HasRows, which chooses between UPDATE and
                            // INSERT, so each key ends up with exactly one written row state; an
                            // existing key has its name, print flag and fixed columns overwritten.
                            OdbcDataReader reader = odbcCmdQuery.ExecuteReader();

                            //存在判定
                            if (reader.HasRows)
                            {
                                //UPDATE
                                SetParamToCmd(odbcCmdUpdate, data);
                                odbcCmdUpdate.ExecuteNonQuery();
                            }
                            else
                            {
                                //INSERT
                                SetParamToCmd(odbcCmdInsert, data);
                                odbcCmdInsert.ExecuteNonQuery();
                            }

                            reader.Close();
                        }

                        //コミット
                        odbcTran.Commit();

                        //OdbcConnectionを閉じる
                        odbcConn.Close();
                    }
                    catch (Exception ex)
                    {
                        // The message is kept for the caller to log, and the rollback undoes
                        // entries already written earlier in the loop, leaving the table as it
                        // was.
                        strMsg = ex.Message;

                        // Failures in rollback or close, including the case where Open failed
                        // before a transaction existed, are swallowed so that the original message
                        // is the one returned.
                        try
                        {
                            //ロールバック
                            odbcTran.Rollback();

                            //OdbcConnectionを閉じる
                            odbcConn.Close();
                        }
                        catch (Exception)
                        {
                            //OdbcConnectionが開いていなくてもsuccessにする
                        }
                    }
                }
                finally
                {
                    //OdbcConnectionを開いている場合に閉じる
                    if (odbcConn != null)
                    {
                        odbcConn.Dispose();
                    }
                }
            }

            // Empty when every entry was committed, otherwise the message of the exception that
            // stopped the loop.
            return strMsg;
        }

        //---DB参照
        static private OdbcCommand MakeCmdQuery(OdbcConnection odbcConn)
        {
            OdbcCommand odbcCmd = new OdbcCommand(" SELECT   *"
                                               + "   FROM N1030_DATASBTTBL"
                                               + "  WHERE"
                                               + "        N1030_DATASBT = ?",
            odbcConn);

            // The name is only for lookup by the caller; ODBC binds the ? markers by position, in
            // the order parameters are added.
            odbcCmd.Parameters.Add("DATASBT", OdbcType.Text);

            return odbcCmd;
        }

        /// <summary>
        /// Sets values by name, so one method fills both the UPDATE and the INSERT even though
        /// their parameters were added in different orders.
        /// </summary>
        static private void SetParamToCmd(OdbcCommand cmd , ServiceSBT sbt)
        {
            cmd.Parameters["DATASBT"].Value = sbt.strDataBt;
            cmd.Parameters["DATASBTNM"].Value = sbt.strDatasBtnm;
            cmd.Parameters["PRINTUSEKBN"].Value = sbt.strPrintUserKbn;
        }

        static private OdbcCommand MakeCmdUpdate(OdbcConnection odbcConn)
        {
            // Only the name and print flag vary; every other column is reset to the same literals
            // the INSERT uses, so an updated row matches a freshly inserted one.
            OdbcCommand odbcCmd = new OdbcCommand(" UPDATE N1030_DATASBTTBL"
                                               + "   SET N1030_EXCELTEMP= '',"
                                               + "   N1030_DATASBTNM= ?,"
                                               + "   N1030_PRINTUSEKBN= ?,"
                                               + "   N1030_CONVUSEKBN= '0',"
                                               + "   N1030_RECSIZE= 0,"
                                               + "   N1030_SYSUSERID= 'NAA01',"
                                               + "   N1030_SYSREGDATE= #2018/07/30 00:00:00#,"
                                               + "   N1030_SYSUPDDATE= #2018/07/30 00:00:00#,"
                                               + "   N1030_DUMMY= '統計用受給者認定情報のデータ連携対応'"
                                               + "   WHERE"
                                               + "   N1030_DATASBT = ?",
            odbcConn);

            // Added in the order of the ? markers: name, then print flag, then the key in the
            // WHERE clause.
            odbcCmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            odbcCmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);
            odbcCmd.Parameters.Add("DATASBT", OdbcType.Text);

            return odbcCmd;
        }

        static private OdbcCommand MakeCmdInsert(OdbcConnection odbcConn)
        {
            OdbcCommand odbcCmd = new OdbcCommand(" INSERT INTO N1030_DATASBTTBL("
                                               + "   N1030_DATASBT,"
                                               + "   N1030_DATASBTNM,"
                                               + "   N1030_EXCELTEMP,"
                                               + "   N1030_PRINTUSEKBN,"
                                               + "   N1030_CONVUSEKBN,"
                                               + "   N1030_RECSIZE,"
                                               + "   N1030_SYSUSERID, "
                                               + "   N1030_SYSREGDATE, "
                                               + "   N1030_SYSUPDDATE, "
                                               + "   N1030_DUMMY)"
                                               + " VALUES(?,?,'',?,'0',0,'NAA01',#2018/07/30 00:00:00#,#2018/07/30 00:00:00#,'統計用受給者認定情報のデータ連携対応')",
            odbcConn);

            // Order matches the three ? markers in VALUES: key, name, then print flag.
            odbcCmd.Parameters.Add("DATASBT", OdbcType.Text);
            odbcCmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            odbcCmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);

            return odbcCmd;
        }
    }
}
