/*
 * Creates or updates two fixed rows in the N1030_DATASBTTBL table over ODBC, and reports the
 * outcome through the exit code and an error file. Main stops if another process with the same
 * name is running, then calls N1030_DBSetup. That method looks up each entry by key on one
 * connection, updates the row if it exists or inserts it if not, all inside a single transaction.
 * Any error text comes back to Main as a string: an empty string means success and deletes the
 * error file, while any message is written to that file with a timestamp.
 */
using System;
using System.Data.Odbc;
using System.IO;

/// <summary>
/// 高額介護サービス費データマスタメンテナンス
/// </summary>
namespace SELBELIA104
{
    class SELBELIA104
    {
        // メインルーチン
        public enum Result {
            OK = 0,        // 正常終了
            ERROR = 1      // 異常終了  
        }
        /// <summary>
        /// The path is built from the executable's base directory, so the file's location does not
        /// depend on the working directory.
        /// </summary>
        private static readonly string ERR_LOG_FILE = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA104.err");
        static int Main()
        {
            string strMessage = String.Empty;

            // プロセス二重起動チェック
            if (System.Diagnostics.Process.GetProcessesByName(
                System.Diagnostics.Process.GetCurrentProcess().ProcessName).Length - 1 > 0)
            {
                // The current process counts itself, so a length above one means another copy is
                // running; that case returns ERROR before the database or error file is touched.
                return (int)Result.ERROR;
            }

            try
            {
                // データベース更新
                strMessage = N1030_DBSetup();
            }
            catch (Exception ex)
            {
                // Anything thrown outside the setup's own try, such as while building commands,
                // becomes a message here and takes the same logging and exit path.
                strMessage = ex.Message;
            }

            try
            {
                if (String.IsNullOrEmpty(strMessage))
                {
                    // File.Delete does not throw when the file is absent, so a clean run simply
                    // clears any error left by an earlier failed run.
                    File.Delete(ERR_LOG_FILE);
                }
                else
                {
                    // StreamWriter overwrites the file, so it holds only the most recent failure.
                    using (System.IO.StreamWriter sw = new System.IO.StreamWriter(ERR_LOG_FILE))
                    {
                        sw.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "));
                        sw.Write(strMessage);
                        sw.Flush();
                        sw.Close();
                    }
                }
            }
            catch (Exception)
            {
            }

            // The exit code depends only on the message, not on whether the error file could be
            // written, since that catch is empty.
            if (!String.IsNullOrEmpty(strMessage))
            {
                return (int)Result.ERROR;
            }
            return (int)Result.OK;
        }

        // 4-8区分の初期データをテーブルへ登録
        public struct ServiceSBT {
            public string strDataBt;        // 区分（文字列）
            public string strDatasBtnm;     // 名称
            public string strPrintUserKbn;  // 帳票の利用区分 
            public ServiceSBT(string DataBt, string DatasBtnm, string UserKbn)
            {
                strDataBt = DataBt;
                strDatasBtnm = DatasBtnm;
                strPrintUserKbn = UserKbn;
            }
        }
        /// <summary>
        /// Returns an empty string on success or the exception message on failure; it never throws
        /// from inside its try block.
        /// </summary>
        private static string N1030_DBSetup()
        {
            string strErr = string.Empty;
            string strConn = "DSN=N_DensoDB";

            //「３Ｄ１」、「３Ｄ２」をすでにいるか確認する。
            //　　　いない場合、
            //　　　　　「N1030_ExcelTemp」：空、「N1030_Datasbtnm」「N1030_PrintUseKbn」　必ず入力
            //　　　存在する場合、
            //　　　　　「N1030_Datasbtnm」「N1030_PrintUseKbn」　必ず入力
            ServiceSBT[] ary = {
                                    new ServiceSBT("3D1", "高額介護サービス費月別集計一覧表情報","0"), 
                                    new ServiceSBT("3D2", "高額介護サービス費月別集計一覧表情報（総合事業）","0")
                                   };

            using (OdbcConnection odbcConn = new OdbcConnection())
            {
                odbcConn.ConnectionString = strConn;
                OdbcTransaction odbcTran = null;

                // The commands are built before Open, and the transaction is attached to each of
                // them after BeginTransaction, which needs an open connection.
                OdbcCommand cmdQry = MakeCmdQuery(odbcConn);
                OdbcCommand cmdUpdate = MakeCmdUpdate(odbcConn);
                OdbcCommand cmdInsert = MakeCmdInsert(odbcConn);

                try
                {
                    odbcConn.Open();

                    odbcTran = odbcConn.BeginTransaction();
                    cmdQry.Transaction = odbcTran;
                    cmdUpdate.Transaction = odbcTran;
                    cmdInsert.Transaction = odbcTran;
                    foreach (var sbt in ary)
                    {
                        // Only the key changes per iteration, so one query command is reused for
                        // both entries.
                        cmdQry.Parameters["DATASBT"].Value = sbt.strDataBt;

                        var reader = cmdQry.ExecuteReader();
                        // Any matching row counts: HasRows true sends the entry to the update,
                        // whose WHERE touches every row with that key.
                        if (reader.HasRows)
                        {
                            SetParamToCmd(cmdUpdate, sbt);
                            cmdUpdate.ExecuteNonQuery();
                        }
                        else
                        {
                            SetParamToCmd(cmdInsert, sbt);
                            cmdInsert.ExecuteNonQuery();
                        }
                        // The reader is closed so that cmdQry can be executed again on the next
                        // iteration.
                        reader.Close();
                    }
                    // Commit happens once, after both entries, so either both rows are written or
                    // neither is.
                    odbcTran.Commit();

                    odbcConn.Close();
                }
                catch (Exception ex)
                {
                    strErr = ex.Message;
                    // Failures during rollback or close are swallowed, so the returned message
                    // stays the original error.
                    try
                    {
                        odbcTran.Rollback();
                        odbcConn.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            return strErr;
        }


        //	問合せコマンドオブジェクトの作成
        private static OdbcCommand MakeCmdQuery(OdbcConnection odbcConn)
        {
            var cmd = new OdbcCommand(
                " SELECT " +
                "   *" +
                "   FROM N1030_DATASBTTBL" +
                "  WHERE" +
                "        N1030_DATASBT = ?", odbcConn);
            // The name is only used to look the parameter up; ODBC binds each ? by its position.
            cmd.Parameters.Add("DATASBT", OdbcType.Text);
            return cmd;
        }

        /// <summary>
        /// Values are set by name, so this one helper serves both the update and the insert even
        /// though their parameters are added in different orders.
        /// </summary>
        private static void SetParamToCmd(OdbcCommand cmd, ServiceSBT sbt)
        {
            cmd.Parameters["DATASBT"].Value = sbt.strDataBt;
            cmd.Parameters["DATASBTNM"].Value = sbt.strDatasBtnm;
            cmd.Parameters["PRINTUSEKBN"].Value = sbt.strPrintUserKbn;
        }

        //	更新コマンドオブジェクトの作成
        private static OdbcCommand MakeCmdUpdate(OdbcConnection odbcConn)
        {
            // Every non-key column is set to the same constants the insert uses, so the row ends
            // up the same whether it existed or not.
            var cmd = new OdbcCommand(
                " UPDATE N1030_DATASBTTBL" +
                "   SET N1030_EXCELTEMP= ''," +
                "   N1030_DATASBTNM= ?," +
                "   N1030_PRINTUSEKBN= ?," +
                "   N1030_CONVUSEKBN= '0'," +
                "   N1030_RECSIZE= 0," +
                "   N1030_SYSUSERID= 'NAA01'," +
                "   N1030_SYSREGDATE= #2018/08/20 00:00:00#," +
                "   N1030_SYSUPDDATE= #2018/08/20 00:00:00#," +
                "   N1030_DUMMY= '年間高額介護サービス費の創設'" +
                "   WHERE" +
                "   N1030_DATASBT = ?", odbcConn);
            // The add order must follow the ? order in the SQL: name, usage flag, then the key in
            // WHERE.
            cmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            cmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);
            cmd.Parameters.Add("DATASBT", OdbcType.Text);
            return cmd;
        }

        //	追加コマンドオブジェクトの作成
        private static OdbcCommand MakeCmdInsert(OdbcConnection odbcConn)
        {
            var cmd = new OdbcCommand(
                " INSERT INTO N1030_DATASBTTBL(" +
                "   N1030_DATASBT," +
                "   N1030_DATASBTNM," +
                "   N1030_EXCELTEMP," +
                "   N1030_PRINTUSEKBN," +
                "   N1030_CONVUSEKBN," +
                "   N1030_RECSIZE," +
                "   N1030_SYSUSERID, " +
                "    N1030_SYSREGDATE, " +
                "    N1030_SYSUPDDATE, " +
                "    N1030_DUMMY) VALUES(?,?,'',?,'0',0,'NAA01',#2018/08/20 00:00:00#,#2018/08/20 00:00:00#,'年間高額介護サービス費の創設')", odbcConn);
            // The add order matches the VALUES list: key, name, then the usage flag as the third
            // ?, after the literal empty template.
            cmd.Parameters.Add("DATASBT", OdbcType.Text);
            cmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            cmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);
            return cmd;
        }
    }
}
