/*
 * Seeds a lookup table over ODBC with a fixed list of code rows and reports the outcome as a
 * process exit code. Main refuses to run beside another instance of the same process name, then
 * calls N1030_DBSetup, which upserts every entry of its array inside one transaction. For each
 * code, a SELECT decides between the prepared UPDATE and INSERT commands. Any exception becomes a
 * message string, which Main writes with a timestamp to an error file beside the executable; on
 * success it deletes that file instead.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Data.Odbc;

namespace SELBELIA88
{
	class SELBELIA88
	{
		/// <summary>
		/// Resolved against the application base directory rather than the working directory, so
		/// the file sits beside the executable wherever it is launched from.
		/// </summary>
		private static readonly string ERR_LOG_FILE =
			Path.Combine( AppDomain.CurrentDomain.BaseDirectory, "SELBELIA88.err" );

		/// <summary>
		/// Returned from Main as the process exit code.
		/// </summary>
		public enum Result
		{
			OK    = 0,
			ERROR = 1
		}

		/// <summary>
		/// One row to seed: the code used as the table key, its display name, and the value written
		/// to the PRINTUSEKBN column, which is "0" or "1" in the list below.
		/// </summary>
		public struct ServiceSBT
		{
			public string strDataBt;
			public string strDatasBtnm;
			public string strPrintUserKbn;

			public ServiceSBT( string DataBt, string DatasBtnm, string UserKbn )
			{
				this.strDataBt = DataBt;
				this.strDatasBtnm = DatasBtnm;
				this.strPrintUserKbn = UserKbn;
			}
		}


		static int Main()
		{
			string	emsg	= string.Empty;
			//----------------------------------------------------------------------
			//多重起動チェック
			if ( Process.GetProcessesByName( Process.GetCurrentProcess().ProcessName ).Length - 1 > 0 )
			{
				// The process list includes this instance, so a count above one means another copy
				// is running; it exits with ERROR without touching the error file.
				return (int)Result.ERROR;
			}

			try
			{
				emsg = N1030_DBSetup();
			}
			catch (Exception ec)
			{
				emsg = ec.Message;
			}
			//----------------------------------------------------------------------
			try
			{
				// An empty message means the setup succeeded, so a stale error file from an
				// earlier failed run is removed.
				if ( string.IsNullOrEmpty( emsg ) )
				{
					File.Delete(ERR_LOG_FILE);
				}
				else
				{
					// This StreamWriter constructor overwrites the file, so it holds only the
					// latest failure.
					using ( StreamWriter sw = new StreamWriter( ERR_LOG_FILE ) )
					{
						sw.Write( DateTime.Now.ToString( "yyyy/MM/dd HH:mm:ss " ) );
						sw.Write( emsg );
						sw.Flush();
						sw.Close();
					}
				}
			}
			catch ( Exception )
			{
			}

			// Failures while writing or deleting the log are swallowed above, so the exit code
			// depends only on the setup message.
			return ( string.IsNullOrEmpty( emsg ) ? (int)Result.OK : (int)Result.ERROR );
		}

		private static string N1030_DBSetup()
		{
			// Stays empty unless an exception is caught, and the caller treats empty as success.
			string	emsg	= string.Empty;
			//----------------------------------------------------------------------
			//			   データソース名　初期値
			string	ODBC_InitVal	= "DSN=N_DensoDB";
			//----------------------------------------------------------------------

			ServiceSBT[] arrayData = new ServiceSBT[]{
				new ServiceSBT("37M","自己負担額確認情報（総合事業）","1"),
				new ServiceSBT("37N","補正済自己負担額情報（総合事業）","0"),
				new ServiceSBT("387","支給額計算結果連絡票情報（総合事業）","0"),
				new ServiceSBT("388","支給額計算結果連絡票情報（総合事業）","1"),
				new ServiceSBT("38C","支給（不支給）決定通知書情報（総合事業）","1"),
				new ServiceSBT("38H","支給（不支給）決定者一覧表情報（総合事業）","1"),
				new ServiceSBT("38W","振込依頼書情報（総合事業）","1"),
				new ServiceSBT("38V","給付実績情報（総合事業）","1"),
				new ServiceSBT("38U","給付実績情報（総合事業）","0"),
				new ServiceSBT("38N","振込データ情報","0"),
				new ServiceSBT("38X","振込データ情報（総合事業）","0"),
				new ServiceSBT("377","自己負担額証明書情報（総合事業）申請書情報","0"),
				new ServiceSBT("37S","自己負担額証明書情報（総合事業）","0"),
				new ServiceSBT("P14","取下げ支給申請書情報一覧（医療システム向け）（総合事業）","0"),
				new ServiceSBT("P15","実績変動分自己負担額確認情報一覧（総合事業）","0"),
				new ServiceSBT("P16","取下げ支給申請書情報一覧（総合事業）","0"),
				new ServiceSBT("P17","支給額計算結果連絡票空白変換リスト（総合事業）","0"),
				new ServiceSBT("P18","他保険者分支給額計算結果連絡票一覧","0"),
				new ServiceSBT("EPC","補正済自己負担額情報未登録エラーリスト（総合事業）","0"),
				new ServiceSBT("EPD","補正済自己負担額情報エラーリスト（総合事業）","0"),
				new ServiceSBT("EPE","支給額計算結果連絡票情報未登録エラーリスト（総合事業）","0"),
				new ServiceSBT("EPF","支給額計算結果連絡票情報エラーリスト（総合事業）","0"),
				new ServiceSBT("EPG","給付実績情報未登録エラーリスト（総合事業）","0"),
				new ServiceSBT("EPH","給付実績情報エラーリスト（総合事業）","0"),
				new ServiceSBT("EPI","支給額計算処理エラーリスト（保険者向け）","0"),
				new ServiceSBT("EPJ","自己負担額証明書情報（総合事業）申請書未登録エラーリスト","0"),
				new ServiceSBT("EPK","自己負担額証明書情報（総合事業）申請書関連エラーリスト","0")
			};

			// The three commands are built once on this connection and reused for each row, with
			// only their parameter values changing.
			using ( OdbcConnection odbcConn = new OdbcConnection() )
			{
				odbcConn.ConnectionString = ODBC_InitVal;

				OdbcTransaction odbcTrn = null;

				OdbcCommand odbcCmdQuery  = MakeCmdQuery( odbcConn );
				OdbcCommand odbcCmdUpdate = MakeCmdUpdate( odbcConn );
				OdbcCommand odbcCmdInsert = MakeCmdInsert( odbcConn );
				
				try
				{
					odbcConn.Open();
					// All rows go through one transaction, so a failure on any row rolls back the
					// rows already written.
					odbcTrn = odbcConn.BeginTransaction();
					odbcCmdQuery.Transaction  = odbcTrn;
					odbcCmdUpdate.Transaction = odbcTrn;
					odbcCmdInsert.Transaction = odbcTrn;

					foreach( ServiceSBT sbt in arrayData )
					{
						//存在チェック
						odbcCmdQuery.Parameters["DATASBT"].Value = sbt.strDataBt;
						OdbcDataReader reader = odbcCmdQuery.ExecuteReader();

						// Any matching row selects UPDATE, which rewrites every row with that
						// code; no rows selects INSERT.
						if ( reader.HasRows )
						{
							//あればアップデート
							SetParamToCmd( odbcCmdUpdate, sbt );
							odbcCmdUpdate.ExecuteNonQuery();
						}
						else
						{
							// なければインサート
							SetParamToCmd( odbcCmdInsert, sbt );
							odbcCmdInsert.ExecuteNonQuery();
						}

						// Closed on each pass, before the next ExecuteReader on the same query
						// command.
						reader.Close();
					}

					//終了
					odbcTrn.Commit();
					odbcConn.Close();

				}
				catch ( Exception e1 )
				{
					emsg = e1.Message;

					try
					{
						// If Open or BeginTransaction threw, odbcTrn is still null and this call
						// throws; the empty catch absorbs that, so the original message is
						// returned.
						odbcTrn.Rollback();
						odbcConn.Close();
					}
					catch ( Exception )
					{
					}
				}
			}

			return emsg;
		}

		private static OdbcCommand MakeCmdQuery( OdbcConnection odbcConn )
		{
			OdbcCommand odbcCmd = new OdbcCommand(
				  " SELECT   *"
				+ "   FROM N1030_DATASBTTBL "
				+ "  WHERE        N1030_DATASBT = ?"
				, odbcConn
			);

			// ODBC binds ? placeholders by position, not by name; the name only lets callers look
			// the parameter up.
			odbcCmd.Parameters.Add( "DATASBT", OdbcType.Text) ;

			return odbcCmd;
		}

		/// <summary>
		/// Sets values by name, so the same method serves both commands even though they add their
		/// parameters in different orders.
		/// </summary>
		private static void SetParamToCmd( OdbcCommand odbcCmd, ServiceSBT sbt )
		{
			odbcCmd.Parameters[ "DATASBT" ].Value    = sbt.strDataBt;
			odbcCmd.Parameters[ "DATASBTNM" ].Value  = sbt.strDatasBtnm;
			odbcCmd.Parameters[ "PRINTUSEKBN" ].Value = sbt.strPrintUserKbn;
		}

		/// <summary>
		/// Apart from the display name and PRINTUSEKBN, the column values are literals matching
		/// those in MakeCmdInsert, so a row ends up the same whichever path wrote it.
		/// </summary>
		private static OdbcCommand MakeCmdUpdate( OdbcConnection odbcConn )
		{
			OdbcCommand odbcCmd = new OdbcCommand(
				  " UPDATE N1030_DATASBTTBL "
				+ "  SET N1030_EXCELTEMP= '',"
				+ "   N1030_DATASBTNM= ?,"
				+ "   N1030_PRINTUSEKBN= ?,"
				+ "   N1030_CONVUSEKBN= '0',"
				+ "   N1030_RECSIZE= 0,"
				+ "   N1030_SYSUSERID= 'NAA01',"
				+ "   N1030_SYSREGDATE= #2016/10/24 00:00:00#,"
				+ "   N1030_SYSUPDDATE= #2016/10/24 00:00:00#,"
				+ "   N1030_DUMMY= '高額合算の総合事業対応'"
				+ "   WHERE "
				+ "  N1030_DATASBT = ?"
				, odbcConn
			);

			// Added in the order of the ? marks: name, PRINTUSEKBN, then the WHERE key last.
			odbcCmd.Parameters.Add( "DATASBTNM",  OdbcType.Text );
			odbcCmd.Parameters.Add( "PRINTUSEKBN", OdbcType.Text );
			odbcCmd.Parameters.Add( "DATASBT",    OdbcType.Text );

			return odbcCmd;
		}

		private static OdbcCommand MakeCmdInsert( OdbcConnection odbcConn )
		{
			OdbcCommand odbcCmd = new OdbcCommand(
				  " INSERT INTO N1030_DATASBTTBL("
				+ "   N1030_DATASBT,"
				+ "   N1030_DATASBTNM,"
				+ "   N1030_EXCELTEMP,"
				+ "   N1030_PRINTUSEKBN,"
				+ "   N1030_CONVUSEKBN,"
				+ "   N1030_RECSIZE,"
				+ "   N1030_SYSUSERID, "
				+ "   N1030_SYSREGDATE, "
				+ "   N1030_SYSUPDDATE, "
				+ "   N1030_DUMMY) VALUES(?,?,'',?,'0',0,'NAA01',#2016/10/24 00:00:00#,#2016/10/24 00:00:00#,'高額合算の総合事業対応')"
				, odbcConn
			);

			// The order matches the VALUES list, where the key comes first, unlike in the update
			// command.
			odbcCmd.Parameters.Add( "DATASBT",    OdbcType.Text );
			odbcCmd.Parameters.Add( "DATASBTNM",  OdbcType.Text );
			odbcCmd.Parameters.Add( "PRINTUSEKBN", OdbcType.Text );

			return odbcCmd;
		}
	}
}
