/*
 * Runs once as a console job that makes sure a fixed set of records is present in the
 * N1030_DATASBTTBL table over ODBC, and returns 0 on success or 1 on failure as the process exit
 * code. Main refuses to run while another process of the same name is alive, then calls
 * N1030_DBSetup, which checks each entry of a built-in list and then updates or inserts it inside
 * one transaction. Any error comes back as a message string, never as an exception. Main then
 * either deletes the error log file or overwrites it with a timestamped message.
 */
using System;
using System.IO;
using System.Data.Odbc;
using System.Diagnostics;

namespace SELBELIA106
{
    class SELBELIA106
    {
        /// <summary>
        /// Cast to int and used as the exit code: 0 for OK and 1 for ERROR.
        /// </summary>
        public enum Result : int
        {
            OK = 0x0
          , ERROR = 0x1
        };

        /// <summary>
        /// One row to upsert: key, name, print-use flag, and the value written to the N1030_DUMMY
        /// column, in that order.
        /// </summary>
        public struct ServiceSBT
        {
            public String strDataBt;
            public String strDatasBtnm;
            public String strPrintUserKbn;
            public String strDummy;
            public ServiceSBT (String DataBt, String DatasBtnm, String UserKbn, String Dummy)
            {
                strDataBt = DataBt;
                strDatasBtnm = DatasBtnm;
                strPrintUserKbn = UserKbn;
                strDummy = Dummy;
            }
        }

        //*****************************
        //  メイン処理
        //*****************************
        static  int   Main( )
        {
            // Stays empty on success; a non-empty value is both what gets logged and the failure
            // signal.
            string errMsg = String.Empty;

            //2重起動ﾁｪｯｸ
            if (Process.GetProcessesByName (
                    Process.GetCurrentProcess().ProcessName).Length - 1 > 0)
            {
                // The process list includes this process, so a count above 1 means another copy is
                // running; that copy's log file is left alone.
                return ((int)Result.ERROR);
            }

            //ﾃﾞｰﾀ取得SBTﾃﾞｰﾀ登録処理
            try
            {
                errMsg = N1030_DBSetup ( );
            }
            catch (Exception exception)
            {
                // Catches any exception N1030_DBSetup lets escape, so it is logged the same way as
                // a returned message.
                errMsg = exception.Message;
            }

			// エラーログ
			try
			{
				if ( String.IsNullOrEmpty( errMsg ) )
				{
					// On success a log left by an earlier failed run is removed, so the file only
					// exists after a failure; File.Delete does not throw when the file is absent.
					File.Delete( ERR_LOG_FILE );         // ログファイル削除
				}
				else
				{
					// The StreamWriter replaces any existing content, so the file holds only the
					// latest error.
					using ( StreamWriter fout = new StreamWriter( ERR_LOG_FILE ) )
					{                                   // ログファイル出力
						fout.Write( DateTime.Now.ToString( "yyyy/MM/dd HH:mm:ss " ) );
						fout.Write( errMsg );
						fout.Flush( );
						fout.Close( );
					}
				}
			}
			catch ( Exception )
			{ }

            // A logging failure has been swallowed above, so the exit code depends only on errMsg.
            if (false == String.IsNullOrEmpty(errMsg))
            {
                // エラー時、リターンコード1を返却してプログラム終了
                return ((int)Result.ERROR);
            }

            //正常終了
            return ((int)Result.OK);

        }
        //************************
        //* SBTﾃﾞｰﾀ登録
        //************************
        private static  String  N1030_DBSetup()
        {
            // Returned as is: empty when every row was committed, otherwise the message of the
            // first exception.
            string  errMsg = String.Empty;
            string  strConnString = "DSN=N_DensoDB";        //DB接続文字列
            OdbcCommand  cmdQuery = null;
            OdbcCommand  cmdUpdate = null;
            OdbcCommand  cmdInsert = null;
            OdbcTransaction  sqlTransaction = null;
            OdbcDataReader sqlDataReader = null;
    
            // The fixed rows to upsert: thirteen FC/FM/FN/FO keys and one numeric key, all with
            // print-use flag 0.
            ServiceSBT[]    settings =
            {
                 new ServiceSBT("FC5",  "高額障害福祉サービス等給付費給付判定結果情報（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FC6",  "高額障害福祉サービス等給付費給付のお知らせ情報（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FC7",  "高額障害福祉サービス等給付費支給（不支給）決定通知書情報（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FCI",  "高額障害福祉サービス等給付費給付対象者一覧表（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FCJ",  "高額障害福祉サービス等給付費給付のお知らせ（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FCK",  "高額障害福祉サービス等給付費支給申請書（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FCL",  "外字空白印字リスト（高額障害福祉サービス等給付費給付対象者）（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FCM",  "高額障害福祉サービス等給付費支給（不支給）決定者一覧表（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FCN",  "高額障害福祉サービス等給付費支給（不支給）決定通知書（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FCO",  "外字空白印字リスト（高額障害福祉サービス等給付費支給（不支給）決定者）（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FMA",  "高額障害福祉サービス等給付費給付判定結果情報取込エラーリスト（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FNA",  "高額障害福祉サービス等給付費給付判定結果情報受付点検エラーリスト（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("FOA",  "高額障害福祉サービス等給付費給付判定結果エラーリスト（施行令第四十三条の五第六項）",  "0" ,"障害者総合支援の審査基準の見直し対応"),
                 new ServiceSBT("324",  "介護給付費通知一覧表情報（総合事業）",  "0" ,"介護給付費通知の総合事業対応")
            };

    
            using (OdbcConnection odbcConn = new OdbcConnection ())
            {

                odbcConn.ConnectionString = strConnString;
                try
                {
                    odbcConn.Open();

                    // All three commands share this transaction, so the rows are committed
                    // together or not at all.
                    sqlTransaction = odbcConn.BeginTransaction();
               // ｺﾏﾝﾄﾞ 作成
                    cmdQuery = MakeCmdQuery (odbcConn);
                    cmdQuery.Transaction = sqlTransaction;
                    cmdUpdate = MakeCmdUpdate(odbcConn);
                    cmdUpdate.Transaction = sqlTransaction;
                    cmdInsert = MakeCmdInsert(odbcConn);
                    cmdInsert.Transaction = sqlTransaction;

                    foreach (ServiceSBT  sbt in settings)
                    {
               // 存在チェック
                        cmdQuery.Parameters["DATASBT"].Value = sbt.strDataBt;
                        // Only existence matters here; the selected columns are never read.
                        sqlDataReader = cmdQuery.ExecuteReader( );

                        // A key that is already present is updated in place, so running the job
                        // again changes no row count.
                        if (sqlDataReader.HasRows)
                        {
                    // UPDATE
                            SetParamToCmd (cmdUpdate, sbt);
                            cmdUpdate.ExecuteNonQuery();
                        }
                        else
                        {
                    // INSERT
                            SetParamToCmd (cmdInsert, sbt);
                            cmdInsert.ExecuteNonQuery();
                        }

                        // The reader is closed on every pass so the next ExecuteReader on this
                        // connection can open a new one.
                        sqlDataReader.Close( );
                    }

                    // Commit comes only after all 14 rows succeed; an exception on any row skips
                    // it and goes to the rollback below.
                    sqlTransaction.Commit();
                    odbcConn.Close();
                }
                catch (Exception error)
                {
                    errMsg = error.Message;
                    // Failures during rollback or close are swallowed so that errMsg keeps the first
                    // error message, which is what ends up in the log.
                    try
                    {
                        // If Open or BeginTransaction failed, sqlTransaction is still null, and
                        // the resulting exception is absorbed by the empty catch.
                        sqlTransaction.Rollback();
                        odbcConn.Close();
                    }
                    catch (Exception )
                    {
                    }
                }
            }
    
            return errMsg;
        }
        private static  OdbcCommand  MakeCmdQuery (OdbcConnection odbcConn)
        {
            OdbcCommand     cmd;

            cmd = new OdbcCommand(
                                " SELECT   *"
                               +"   FROM N1030_DATASBTTBL "
                               +" WHERE"
                               +"        N1030_DATASBT = ?"
                               , odbcConn);

            // The name "DATASBT" is how N1030_DBSetup finds this parameter for each key.
            cmd.Parameters.Add("DATASBT", OdbcType.Text);
    
            return cmd;
        }
        /// <summary>
        /// Looks parameters up by name, so both the update and insert commands must define all four
        /// names; their order comes from the command builders.
        /// </summary>
        private static  void  SetParamToCmd (OdbcCommand cmd, ServiceSBT  sbt)
        {
            cmd.Parameters["DATASBT"].Value = sbt.strDataBt;
            cmd.Parameters["DATASBTNM"].Value = sbt.strDatasBtnm;
            cmd.Parameters["PRINTUSEKBN"].Value = sbt.strPrintUserKbn;
            cmd.Parameters["DUMMY"].Value = sbt.strDummy;
        }
        private static  OdbcCommand  MakeCmdUpdate(OdbcConnection odbcConn)
        {
            OdbcCommand     cmd;
            String          sUpdate = String.Empty;
    
            sUpdate += " UPDATE N1030_DATASBTTBL   SET ";
            // Every column except the name, print-use flag and dummy value is reset to fixed
            // constants, matching what the insert writes.
            sUpdate += "N1030_EXCELTEMP= '',";
            sUpdate += "   N1030_DATASBTNM= ?,";
            sUpdate += "   N1030_PRINTUSEKBN= ?,";
            sUpdate += "   N1030_CONVUSEKBN= '0',";
            sUpdate += "   N1030_RECSIZE= 0,";
            sUpdate += "   N1030_SYSUSERID= 'NAA01',";
            sUpdate += "   N1030_SYSREGDATE= #2018/10/22 00:00:00#,";
            sUpdate += "   N1030_SYSUPDDATE= #2018/10/22 00:00:00#,";
            sUpdate += "   N1030_DUMMY= ? ";
            sUpdate += "  WHERE";
            sUpdate += "   N1030_DATASBT = ?";
    
            cmd = new OdbcCommand( sUpdate, odbcConn);

            // ODBC binds ? markers by position, not by name, so these Adds must follow the order
            // of the markers: name, print-use flag, dummy, then the WHERE key. Swapping them would
            // write values into the wrong columns.
            cmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            cmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);
            cmd.Parameters.Add("DUMMY", OdbcType.Text);
            cmd.Parameters.Add("DATASBT", OdbcType.Text);
    
            return cmd;
        }

        private static  OdbcCommand  MakeCmdInsert(OdbcConnection odbcConn)
        {
            OdbcCommand     cmd;
            String          sInsert = String.Empty;
    
            sInsert  = " INSERT INTO N1030_DATASBTTBL(";
            sInsert += "   N1030_DATASBT,";
            sInsert += "   N1030_DATASBTNM,";
            sInsert += "   N1030_EXCELTEMP,";
            sInsert += "   N1030_PRINTUSEKBN,";
            sInsert += "   N1030_CONVUSEKBN,";
            sInsert += "   N1030_RECSIZE,";
            sInsert += "   N1030_SYSUSERID, ";
            sInsert += "   N1030_SYSREGDATE, ";
            sInsert += "   N1030_SYSUPDDATE, ";
            // Four ? markers map to key, name, print-use flag and dummy; the other columns get the
            // same constants the update writes.
            sInsert += "   N1030_DUMMY) VALUES(?,?,'',?,'0',0,'NAA01',#2018/10/22 00:00:00#,#2018/10/22 00:00:00#,?)";
    
            cmd = new OdbcCommand( sInsert, odbcConn);

            // Added in marker order; this order is the reverse of the update's key position, so
            // the two lists cannot be shared.
            cmd.Parameters.Add("DATASBT", OdbcType.Text);
            cmd.Parameters.Add("DATASBTNM", OdbcType.Text);
            cmd.Parameters.Add("PRINTUSEKBN", OdbcType.Text);
            cmd.Parameters.Add("DUMMY", OdbcType.Text);
            return cmd;
        }
		// エラーログファイル
		private static readonly String ERR_LOG_FILE =
				Path.Combine( AppDomain.CurrentDomain.BaseDirectory,
							  "SELBELIA106.err"
                             );
    }
}
