/*
 * Upserts a fixed set of seven rows into the ODBC table N1030_DATASBTTBL, and reports the outcome
 * as a process exit code and an error file. Main refuses to run beside another copy of itself,
 * then calls N1030_DBSetup. That method builds one query, one update and one insert command and
 * binds them to a single transaction. For each row, it queries by key and then updates or inserts.
 * Any error message flows back as a string: Main writes it to the .err file, and an empty string
 * instead deletes that file.
 */
using System;
using System.IO;
using System.Data.Odbc;
using System.Diagnostics;

namespace SELBELIA87
{
    class SELBELIA87
    {
        /// <summary>
        /// Lives next to the executable rather than in the working directory. It holds only the
        /// last run's error, because each failure overwrites it and each success deletes it.
        /// </summary>
        private static readonly string ERR_LOG_FILE = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA87.err");

        /// <summary>
        /// One row to write: the key (strDataBt), the display name (strDatasBtnm) and the
        /// printer-paper code (strPrintUserKbn). SetParamToCmd copies these three fields into the
        /// matching command parameters.
        /// </summary>
        public struct ServiceSBT
        {
            public string strDataBt;
            public string strDatasBtnm;
            public string strPrintUserKbn;

            public ServiceSBT(string DataBt, string DatasBtnm, string UserKbn){
                strDataBt = DataBt;
                strDatasBtnm = DatasBtnm;
                strPrintUserKbn = UserKbn;
            }
        }

        /// <summary>
        /// Its numeric values are what Main returns as the process exit code.
        /// </summary>
        public enum Result
        {
            OK = 0,
            ERROR = 1
        }
        #region コードへの定義が必要な記述

        private static int Main()
        {
            //実行中の同一モジュールの起動をチェック
            string strErr = string.Empty;
            // GetProcessesByName includes this process, so subtracting one counts the other
            // instances. With two copies running, the count is 2 - 1 = 1, so this copy exits with
            // ERROR without touching the database or the error file.
            if (Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length - 1 > 0)
            {
                return (int)Result.ERROR;
            }
            try
            {
                // An exception escaping setup is turned into the same message string that a
                // returned error would give. The file handling and exit code below therefore treat
                // both cases alike.
                strErr = N1030_DBSetup();
            }
            catch(Exception e)
            {
                strErr = e.Message;
            }
            finally
            {
                // The empty catch keeps a failure to delete or write the error file from masking
                // the setup result. The exit code below still reflects strErr.
                try
                {
                    if (string.IsNullOrEmpty(strErr))
                    {
                        File.Delete(ERR_LOG_FILE);
                    }
                    else
                    {
                        using (StreamWriter sw = new StreamWriter(ERR_LOG_FILE))
                        {
                            // The file holds a single entry: a timestamp followed by the message.
                            // StreamWriter's constructor truncates any earlier content.
                            sw.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "));
                            sw.Write(strErr);
                            sw.Flush();
                            sw.Close();
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            
            if (!string.IsNullOrEmpty(strErr))
            {
                return (int)Result.ERROR;
            }
            else
            {
                return (int)Result.OK;
            }
        }

        /// <summary>
        /// 高額介護サービス費の総合事業対応の為、データ種別TBLＮに区分を追加
        /// </summary>
        /// <returns>成否</returns>
        private static string N1030_DBSetup()
        {
            string strErr = string.Empty;
            string s_OdbcConn = "DSN=N_DensoDB";

            // Every entry uses paper code "0". The keys are the values looked up in N1030_DATASBT,
            // and the insert and update paths each leave the same constant columns behind.
            ServiceSBT[] DataSBTs ={
            new ServiceSBT("335","高額介護サービス費給付対象者一覧表情報（総合事業）","0"),
            new ServiceSBT("342","高額介護サービス費給付判定結果情報（総合事業）","0"),
            new ServiceSBT("354","高額介護サービス費支給（不支給）決定者一覧表情報（総合事業）","0"),
            new ServiceSBT("355","高額介護サービス費支給（不支給）決定通知書情報（総合事業）","0"),
            new ServiceSBT("362","振込依頼書（高額）情報（総合事業）","0"),
            new ServiceSBT("397","振込者一覧表情報（総合事業）","0"),
            new ServiceSBT("398","振込不能者一覧表情報（総合事業）","0"),
            };
            using (OdbcConnection odbcConn = new OdbcConnection())
            {
                //ODBCコネクションオープン
                odbcConn.ConnectionString = s_OdbcConn;

                //ODBCコマンド作成
                OdbcTransaction odbcTrans = null;
                // The commands are created before Open and only get the transaction after it
                // starts. All three must share odbcTrans, because a command executed on a
                // connection with an active transaction needs that transaction assigned.
                OdbcCommand cmdQuery = MakeCmdQuery(odbcConn);
                OdbcCommand cmdUpdate = MakeCmdUpdate(odbcConn);
                OdbcCommand cmdInsert = MakeCmdInsert(odbcConn);
                try
                {

                    odbcConn.Open();

                    //トランザクション開始
                    odbcTrans = odbcConn.BeginTransaction();
                    cmdQuery.Transaction = odbcTrans;
                    cmdUpdate.Transaction = odbcTrans;
                    cmdInsert.Transaction = odbcTrans;

                    // Rows are processed in array order inside one transaction. If any row fails,
                    // none of the seven are committed.
                    foreach (ServiceSBT DataSBT in DataSBTs)
                    {
                        //DBの存在チェック
                        cmdQuery.Parameters["DATASBT"].Value = DataSBT.strDataBt;
                        // Only the presence of a row matters; no column of the result is read.
                        OdbcDataReader odbcQueryReader = cmdQuery.ExecuteReader();
                        if (odbcQueryReader.HasRows == true)
                        {
                            //更新
                            SetParamToCmd(cmdUpdate, DataSBT);

                            cmdUpdate.ExecuteNonQuery();
                        }
                        else
                        {
                            //追加
                            SetParamToCmd(cmdInsert, DataSBT);

                            cmdInsert.ExecuteNonQuery();
                        }

                        // The reader is closed at the end of each pass, before the next iteration
                        // runs cmdQuery again.
                        odbcQueryReader.Close();
                    }
                    odbcTrans.Commit();
                    odbcConn.Close();
                }
                catch (Exception ex)
                {
                    strErr = ex.Message;
                    // This inner catch keeps a failing rollback or close from replacing
                    // ex.Message, which is the error returned to Main.
                    try
                    {
                        odbcTrans.Rollback();
                        odbcConn.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            return strErr;
        }

        private static OdbcCommand MakeCmdQuery(OdbcConnection odbcConn)
        {

            // Selecting by the key tells the caller whether the row exists, which decides between
            // cmdUpdate and cmdInsert.
            OdbcCommand cmdQuery = new OdbcCommand(" SELECT   *" +
                                                   "   FROM N1030_DATASBTTBL" +
                                                   "  WHERE" +
                                                   "        N1030_DATASBT = ?",
                                                   odbcConn);

            cmdQuery.Parameters.Add("DATASBT", OdbcType.Text);     //データ区分

            return cmdQuery;
        }

        /// <summary>
        /// Both cmdUpdate and cmdInsert define all three parameter names, so one setter serves
        /// either command. The names only locate each parameter; its position in the collection
        /// decides which ? it fills.
        /// </summary>
        private static void SetParamToCmd(OdbcCommand cmd, ServiceSBT sbt)
        {
            cmd.Parameters["DATASBT"].Value = sbt.strDataBt;                           //データ区分
            cmd.Parameters["DATASBTNM"].Value = sbt.strDatasBtnm;                      //データ名称
            cmd.Parameters["PRINTUSEKBN"].Value = sbt.strPrintUserKbn;                 //プリンタ用紙区分
        }

        /// <summary>
        /// Overwrites the name and paper code, and resets every other column to the same constants
        /// the insert uses. The result is therefore identical whether a row was updated or newly
        /// inserted.
        /// </summary>
        private static OdbcCommand MakeCmdUpdate(OdbcConnection odbcConn)
        {

            OdbcCommand cmdUpdate = new OdbcCommand(" UPDATE N1030_DATASBTTBL" +
                                                    "   SET" +
                                                    " N1030_EXCELTEMP= ''," +
                                                    "   N1030_DATASBTNM= ?," +
                                                    "   N1030_PRINTUSEKBN= ?," +
                                                    "   N1030_CONVUSEKBN= '0'," +
                                                    "   N1030_RECSIZE= 0," +
                                                    "   N1030_SYSUSERID= 'NAA01'," +
                                                    "   N1030_SYSREGDATE= #2016/08/29 00:00:00#," +
                                                    "   N1030_SYSUPDDATE= #2016/08/29 00:00:00#," +
                                                    "   N1030_DUMMY= '高額介護サービス費の総合事業対応'" +
                                                    "   WHERE" +
                                                    "   N1030_DATASBT = ?",
                                                    odbcConn);
            
            cmdUpdate.Parameters.Add("DATASBTNM", OdbcType.Text);    //データ名称
            cmdUpdate.Parameters.Add("PRINTUSEKBN", OdbcType.Text);    //プリンタ用紙区分
            // ODBC binds ? markers by position, so DATASBT is added last to match the WHERE clause
            // at the end. For key "335", the markers receive the name, "0" and "335", in that
            // order.
            cmdUpdate.Parameters.Add("DATASBT", OdbcType.Text);    //データ区分

            return cmdUpdate;
        }
        private static OdbcCommand MakeCmdInsert(OdbcConnection odbcConn)
        {

            OdbcCommand cmdInsert = new OdbcCommand(" INSERT INTO N1030_DATASBTTBL(" +
                                                    "   N1030_DATASBT," +
                                                    "   N1030_DATASBTNM," +
                                                    "   N1030_EXCELTEMP," +
                                                    "   N1030_PRINTUSEKBN," +
                                                    "   N1030_CONVUSEKBN," +
                                                    "   N1030_RECSIZE," +
                                                    "   N1030_SYSUSERID," +
                                                    "    N1030_SYSREGDATE," +
                                                    "    N1030_SYSUPDDATE," +
                                                    "    N1030_DUMMY) VALUES(?,?,'',?,'0',0,'NAA01',#2016/08/29 00:00:00#,#2016/08/29 00:00:00#,'高額介護サービス費の総合事業対応')",
                                                    odbcConn);
            
            // This order follows the column list, in which the key comes first. Swapping these Add
            // calls would write the key into a different column.
            cmdInsert.Parameters.Add("DATASBT", OdbcType.Text);    //データ区分
            cmdInsert.Parameters.Add("DATASBTNM", OdbcType.Text);    //データ名称
            cmdInsert.Parameters.Add("PRINTUSEKBN", OdbcType.Text);    //プリンタ用紙区分

            return cmdInsert;
        }

        #endregion
    }
}
