/*
 * Makes sure that three tables and two indexes exist in the database reached through an ODBC data
 * source, then records the outcome in an error log beside the executable. Main first exits quietly
 * if another process with the same name is running. It then calls CreateTable, which opens the
 * connection and checks the catalog for the first table. Only if that table is missing does
 * CreateTable build five commands with the query builder methods and run them in one transaction.
 * CreateTable reports failure by returning the exception message instead of throwing, and Main
 * turns that string into either a deleted or a freshly written log file.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.IO;
using System.Diagnostics;

namespace SELBELIA80
{
    /// <summary>
    /// Holds no instance state: every method is static, and the log path is the only shared value.
    /// </summary>
    class SELBELIA80
    {
        /// <summary>
        /// The path is resolved against the application's base directory, not the working
        /// directory, so the log lands next to the executable however the program is started; only
        /// Main writes it.
        /// </summary>
        private static readonly string ERR_LOG_FILE = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"SELBELIA80.err");

        /// <summary>
        /// Produces no exit code and no console output; apart from the database, the only visible
        /// result is whether the log file exists and what it holds.
        /// </summary>
        static void Main()
        {
            // 例外時のエラーメッセージ格納用
            string exMessage = string.Empty;

            // 多重起動チェック
            Process currentProcess = Process.GetCurrentProcess();
            // The returned array includes this process itself, so a lone instance sees a length of
            // 1.
            Process[] processes = Process.GetProcessesByName(currentProcess.ProcessName);
            int startedAppCount = processes.Length - 1; // 1を引くのは自分の分
            // With one other copy running, Length is 2 and the count is 1, so this copy returns at
            // once without touching the database or the log.
            if (startedAppCount > 0)
            {
                // 多重起動時は何もせず終了
                return;
            }

            // CreateTable catches its own database errors and returns their message; this catch
            // handles anything thrown outside that inner handler, such as while creating or
            // disposing the connection, so both paths end in the same string.
            try
            {
                // テーブル作成
                exMessage = CreateTable();
            }
            catch (Exception ex)
            {
                exMessage = ex.Message;
            }

            // エラーログファイル出力
            try
            {
                // An empty message means success, and success removes a log left by an earlier
                // failed run; File.Delete raises no error when the file is absent, and any failure
                // to delete or write is swallowed by the empty catch below.
                if (string.IsNullOrEmpty(exMessage))
                {
                    System.IO.File.Delete(ERR_LOG_FILE);
                }
                else
                {
                    // This StreamWriter constructor overwrites an existing file, so the log holds
                    // only the latest failure, not a history.
                    using (StreamWriter sw = new StreamWriter(ERR_LOG_FILE))
                    {
                        // The trailing space in the format separates the timestamp from the
                        // message; the slashes are date-separator placeholders and follow the
                        // current culture.
                        sw.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "));
                        sw.Write(exMessage);
                        sw.Flush();
                        sw.Close();
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// テーブル作成
        /// </summary>
        /// <returns></returns>
        private static string CreateTable()
        {
            // Stays empty unless the inner catch stores an exception message; this string is the
            // method's whole result.
            string exStr = string.Empty;
            // Only a data source name is given, so the driver, database location and any
            // credentials all come from the ODBC configuration registered under that name.
            string connStr = "DSN=N_EntryDB";
            bool tableExists = false;

            using (OdbcConnection odbcConn = new OdbcConnection())
            {
                odbcConn.ConnectionString = connStr;
                // Stays null until the table is found missing, so when N9011 already exists no
                // transaction is ever opened.
                OdbcTransaction odbcTran = null;

                try
                {
                    // Open and the catalog query both sit inside the try, so an unreachable data
                    // source comes back as a returned message rather than an exception.
                    odbcConn.Open();
                    OdbcCommand createCommand;
                    // The table list of the database behind the DSN (Mono's OdbcConnection has no
                    // GetSchema metadata, so the list is read from the SQLite catalog). The loop
                    // stops at the first exact match, and the match is case sensitive because
                    // string.Equals compares ordinally.
                    DataTable tableList = new DataTable();
                    // The connection is already open here, and Fill leaves it open afterwards, so
                    // the same connection serves the transaction that follows.
                    new OdbcDataAdapter("SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table'", odbcConn).Fill(tableList);
                    for (int i = 0; i < tableList.Rows.Count; i++)
                    {
                        string tableName = tableList.Rows[i]["TABLE_NAME"].ToString();
                        if(tableName.Equals("N9011_HIHGSIDOTBL"))
                        {
                            tableExists = true;
                            break;
                        }
                    }

                    // Only the first table is checked: if N9011_HIHGSIDOTBL exists, none of the
                    // five statements runs, including those for the other two tables.
                    if (!tableExists)
                    {
                        // All five commands are built before any of them executes, and each is
                        // bound to this transaction just before it runs, so the tables and indexes
                        // are committed together by the single Commit.
                        odbcTran = odbcConn.BeginTransaction();
                        createCommand = MakeTableN9011Query(odbcConn);
                        OdbcCommand createIdxCommand = MakeIndexN9011Query(odbcConn);
                        OdbcCommand createTableN9012Q = MakeTableN9012Query(odbcConn);
                        OdbcCommand createIdxN9012Q = MakeIndexN9012Query(odbcConn);
                        OdbcCommand createTableN9013Q = MakeTableN9013Query(odbcConn);

                        // Order matters: each index is created right after its own table, because
                        // the index statement refers to that table.
                        createCommand.Transaction = odbcTran;
                        createCommand.ExecuteNonQuery();

                        createIdxCommand.Transaction = odbcTran;
                        createIdxCommand.ExecuteNonQuery();

                        createTableN9012Q.Transaction = odbcTran;
                        createTableN9012Q.ExecuteNonQuery();

                        createIdxN9012Q.Transaction = odbcTran;
                        createIdxN9012Q.ExecuteNonQuery();

                        createTableN9013Q.Transaction = odbcTran;
                        createTableN9013Q.ExecuteNonQuery();

                        // Reached only when every ExecuteNonQuery has succeeded; the first
                        // statement that throws jumps straight to the catch, and Commit is
                        // skipped.
                        odbcTran.Commit();
                    }

                }
                catch (Exception ex)
                {
                    // The message is captured before the rollback attempt, so a later failure
                    // there cannot overwrite it.
                    exStr = ex.Message;

                    try
                    {
                        // When the failure occurs before BeginTransaction, odbcTran is still null;
                        // the empty catch absorbs whatever this block throws, and the using block
                        // disposes the connection in any case.
                        odbcTran.Rollback();
                        odbcConn.Close();
                    }
                    catch (Exception)
                    {
                    }

                }
            }

            // An empty string means the tables already existed or were just created; anything else
            // is the message of the first error.
            return exStr;
        }

        /// <summary>
        /// N9011テーブル作成クエリ作成
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeTableN9011Query(OdbcConnection odbcConn)
        {
            // The three NOT NULL key columns together form the primary key, so a row is identified
            // by the combination of FUKUSJMSNO, CREDATE and RECSEQ; SQLite keeps the length in
            // TEXT(n) as part of the type name and does not enforce it.
            OdbcCommand createCommand = new OdbcCommand
                (@"CREATE TABLE [N9011_HIHGSIDOTBL] "
                + @"([N9011_FUKUSJMSNO] TEXT(10) NOT NULL,"
                + "[N9011_CREDATE] DATETIME NOT NULL,"
                + "[N9011_RECSEQ] TEXT(4) NOT NULL,"
                + "[N9011_IDOYMD] TEXT(8) NOT NULL,"
                + "[N9011_IDOKBNCD] TEXT(1) NOT NULL,"
                + "[N9011_IDOJIYU] TEXT(2) NOT NULL,"
                + "[N9011_IDOJIYUNM]  TEXT(20) ,"
                + "[N9011_KISAIHKNNO] TEXT(6) NOT NULL,"
                + "[N9011_HIHKNNO] TEXT(10) NOT NULL,"
                + "[N9011_HIHKNKANA] TEXT(25) ,"
                + "[N9011_BIRTHDAY] TEXT(8) ,"
                + "[N9011_SEX] TEXT(1) ,"
                + "[N9011_SKAKGETYMD] TEXT(8) ,"
                + "[N9011_SKAKLOSYMD] TEXT(8) ,"
                + "[N9011_RJNSICYOSNNO] TEXT(8) ,"
                + "[N9011_RJNJUKYUNO] TEXT(7) ,"
                + "[N9011_KOHIFTNNO] TEXT(8) NOT NULL,"
                + "[N9011_KOUIKIRAHKNNO] TEXT (6) ,"
                + "[N9011_SNSEISBT] TEXT (1) ,"
                + "[N9011_SNSEISBTNM] TEXT (20) ,"
                + "[N9011_HNSNSEIKBN] TEXT (1) ,"
                + "[N9011_HNSNSEIKBNNM] TEXT (20) ,"
                + "[N9011_SNSEIYMD] TEXT (8) ,"
                + "[N9011_MYOKAIGKBN] TEXT (1) ,"
                + "[N9011_MYOKAIGKBNNM] TEXT (20) ,"
                + "[N9011_YOKAIGKBN] TEXT (2) ,"
                + "[N9011_YOKAIGKBNNM] TEXT (20) ,"
                + "[N9011_NYUKOSTRYMD] TEXT (8) ,"
                + "[N9011_NYUKOENDYMD] TEXT (8) ,"
                + "[N9011_SAKUSEIKBN] TEXT (1) ,"
                + "[N9011_SAKUSEIKBNNM] TEXT (64) ,"
                + "[N9011_SIENJGYSYONO] TEXT (10) ,"
                + "[N9011_SIENJGYSYONAME] TEXT (40) ,"
                + "[N9011_KTKPLNSTRYMD] TEXT (8) ,"
                + "[N9011_KTKPLNENDYMD] TEXT (8) ,"
                + "[N9011_HMNGNDGK] TEXT (6) ,"
                + "[N9011_HMNGNDSTRYMD] TEXT (8) ,"
                + "[N9011_HMNGNDENDYMD] TEXT (8) ,"
                + "[N9011_TNKGNDGK] TEXT (3) ,"
                + "[N9011_TNKGNDSTRYMD] TEXT (8) ,"
                + "[N9011_TNKGNDENDYMD] TEXT (8) ,"
                + "[N9011_KOHIFTJGNUM] TEXT (1) ,"
                + "[N9011_SKNSTRYMD] TEXT (8) ,"
                + "[N9011_SKNENDYMD] TEXT (8) ,"
                + "[N9011_KYFDWNSTRYMD] TEXT (8) ,"
                + "[N9011_KYFDWNENDYMD] TEXT (8) ,"
                + "[N9011_GENSNSEIKBN] TEXT (1) ,"
                + "[N9011_GENSNSEIKBNNM] TEXT (20) ,"
                + "[N9011_RIYOKBN] TEXT (1) ,"
                + "[N9011_RIYOKBNNM] TEXT (20) ,"
                + "[N9011_RIYOKYFRIT] TEXT (3) ,"
                + "[N9011_RIYOSTRYMD] TEXT (8) ,"
                + "[N9011_RIYOENDYMD] TEXT (8) ,"
                + "[N9011_HYJNKBN] TEXT (1) ,"
                + "[N9011_HYJNKBNNM] TEXT (20) ,"
                + "[N9011_NFTNGK] TEXT (5) ,"
                + "[N9011_HYJNSTRYMD] TEXT (8) ,"
                + "[N9011_HYJNENDYMD] TEXT (8) ,"
                + "[N9011_TOKSINCHUKBN] TEXT (1) ,"
                + "[N9011_TOKSINCHUKBNNM] TEXT (20) ,"
                + "[N9011_TOKKAISAKBN] TEXT (1) ,"
                + "[N9011_TOKKAISAKBNNM] TEXT (20) ,"
                + "[N9011_TOKGENTAI] TEXT (1) ,"
                + "[N9011_TOKGENTAINM] TEXT (20) ,"
                + "[N9011_TOKSYOKUGENGAK] TEXT (4) ,"
                + "[N9011_TOKUNIKOGENGAK] TEXT (4) ,"
                + "[N9011_TOKUNIJUNGENGAK] TEXT (4) ,"
                + "[N9011_TOKJURTOKGENGAK] TEXT (4) ,"
                + "[N9011_TOKJURROUGENGAK] TEXT (4) ,"
                + "[N9011_TOKTATOGENGAK] TEXT (4) ,"
                + "[N9011_SIN1GENGAK] TEXT (4) ,"
                + "[N9011_SIN2GENGAK] TEXT (4) ,"
                + "[N9011_SIN3GENGAK] TEXT (4) ,"
                + "[N9011_TOKSTRYMD] TEXT (8) ,"
                + "[N9011_TOKENDYMD] TEXT (8) ,"
                + "[N9011_FUKUKEIGENRT] TEXT (5) ,"
                + "[N9011_FUKUSTRYMD] TEXT (8) ,"
                + "[N9011_FUKUENDYMD] TEXT (8) ,"
                + "[N9011_SKBFKIGSVCUSE] TEXT (1) ,"
                + "[N9011_SKBFKIGSVCUSENM] TEXT (20) ,"
                + "[N9011_KOKIHKNNO] TEXT (8) ,"
                + "[N9011_KOKIHIHKNNO] TEXT (8) ,"
                + "[N9011_KNPHKNNO] TEXT (8) ,"
                + "[N9011_KNPHIHKNNO] TEXT (20) ,"
                + "[N9011_KNPKJNNO] TEXT (10) ,"
                + "[N9011_YOBOUKBN] TEXT (1) ,"
                + "[N9011_YOBOUKBNNM] TEXT (20) ,"
                + "[N9011_YOBOUSTRYMD] TEXT (8) ,"
                + "[N9011_YOBOUENDYMD] TEXT (8) ,"
                + "[N9011_TOKUREITSKBN] TEXT (1) ,"
                + "[N9011_TOKUREITSKBNNM] TEXT (20) ,"
                + "[N9011_SISETUSZHKNNO] TEXT (6) ,"
                + "[N9011_TOKUREISTRYMD] TEXT (8) ,"
                + "[N9011_TOKUREIENDYMD] TEXT (8) ,"
                + "[N9011_NIWARISTRYMD] TEXT (8) ,"
                + "[N9011_NIWARIENDYMD] TEXT (8) ,"
                + "[N9011_TRANSKBN] TEXT (1) NOT NULL,"
                + "[N9011_TRANSDATE] DATETIME ,"
                + "[N9011_SINSAYM] TEXT (6) ,"
                + "[N9011_MEDIAKBN] TEXT (1) ,"
                + "[N9011_SYSUSERID] TEXT (8) NOT NULL,"
                + "[N9011_SYSREGDATE] DATETIME NOT NULL,"
                + "[N9011_SYSUPDDATE] DATETIME NOT NULL,"
                + "[N9011_DUMMY] TEXT (20) ,"
                + "CONSTRAINT [PrimaryKey] PRIMARY KEY ([N9011_FUKUSJMSNO],"
                + "[N9011_CREDATE],"
                + "[N9011_RECSEQ]));", odbcConn);
            // The command is only built here; CreateTable attaches the transaction and executes it
            // first among the five.
            return createCommand;
        }

        /// <summary>
        /// N9011インデックス作成クエリ作成
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeIndexN9011Query(OdbcConnection odbcConn)
        {

            // Indexes the N9011_TRANSKBN column alone, a column declared NOT NULL in the table;
            // the index has the same name as that column, and it must run after the N9011 table
            // exists.
            OdbcCommand createCommand = new OdbcCommand
                (@"CREATE INDEX [N9011_TRANSKBN]"
                + "ON [N9011_HIHGSIDOTBL] ([N9011_TRANSKBN]);", odbcConn);
            return createCommand;
        }

        /// <summary>
        /// N9012テーブル作成クエリ作成
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeTableN9012Query(OdbcConnection odbcConn)
        {
            // Uses the same three-column key as N9011 under its own prefix. It adds TEISEIYMD and
            // TEISEIKBN as required fields, leaves IDOJIYU nullable, and has no IDOKBNCD,
            // KOHIFTNNO or KOUIKIRAHKNNO. From SNSEISBT onward it matches N9011 column for column.
            OdbcCommand createCommand = new OdbcCommand
                (@"CREATE TABLE [N9012_HIHGSTSTBL] "
                + @"([N9012_FUKUSJMSNO] TEXT(10) NOT NULL,"
                + "[N9012_CREDATE] DATETIME NOT NULL,"
                + "[N9012_RECSEQ] TEXT(4) NOT NULL,"
                + "[N9012_IDOYMD] TEXT(8) NOT NULL,"
                + "[N9012_IDOJIYU] TEXT(2) ,"
                + "[N9012_IDOJIYUNM] TEXT(20) ,"
                + "[N9012_TEISEIYMD] TEXT(8) NOT NULL,"
                + "[N9012_TEISEIKBN] TEXT(1) NOT NULL,"
                + "[N9012_KISAIHKNNO] TEXT(6) NOT NULL,"
                + "[N9012_HIHKNNO] TEXT(10) NOT NULL,"
                + "[N9012_HIHKNKANA] TEXT(25) ,"
                + "[N9012_BIRTHDAY] TEXT(8) ,"
                + "[N9012_SEX] TEXT(1) ,"
                + "[N9012_SKAKGETYMD] TEXT(8) ,"
                + "[N9012_SKAKLOSYMD] TEXT(8) ,"
                + "[N9012_RJNSICYOSNNO] TEXT(8) ,"
                + "[N9012_RJNJUKYUNO] TEXT(7) ,"
                + "[N9012_SNSEISBT] TEXT(1) ,"
                + "[N9012_SNSEISBTNM] TEXT(20) ,"
                + "[N9012_HNSNSEIKBN] TEXT(1) ,"
                + "[N9012_HNSNSEIKBNNM] TEXT(20) ,"
                + "[N9012_SNSEIYMD] TEXT(8) ,"
                + "[N9012_MYOKAIGKBN] TEXT(1) ,"
                + "[N9012_MYOKAIGKBNNM] TEXT(20) ,"
                + "[N9012_YOKAIGKBN] TEXT(2) ,"
                + "[N9012_YOKAIGKBNNM] TEXT(20) ,"
                + "[N9012_NYUKOSTRYMD] TEXT(8) ,"
                + "[N9012_NYUKOENDYMD] TEXT(8) ,"
                + "[N9012_SAKUSEIKBN] TEXT(1) ,"
                + "[N9012_SAKUSEIKBNNM] TEXT(64) ,"
                + "[N9012_SIENJGYSYONO] TEXT(10) ,"
                + "[N9012_SIENJGYSYONAME] TEXT(40) ,"
                + "[N9012_KTKPLNSTRYMD] TEXT(8) ,"
                + "[N9012_KTKPLNENDYMD] TEXT(8) ,"
                + "[N9012_HMNGNDGK] TEXT(6) ,"
                + "[N9012_HMNGNDSTRYMD] TEXT(8) ,"
                + "[N9012_HMNGNDENDYMD] TEXT(8) ,"
                + "[N9012_TNKGNDGK] TEXT(3) ,"
                + "[N9012_TNKGNDSTRYMD] TEXT(8) ,"
                + "[N9012_TNKGNDENDYMD] TEXT(8) ,"
                + "[N9012_KOHIFTJGNUM] TEXT(1) ,"
                + "[N9012_SKNSTRYMD] TEXT(8) ,"
                + "[N9012_SKNENDYMD] TEXT(8) ,"
                + "[N9012_KYFDWNSTRYMD] TEXT(8) ,"
                + "[N9012_KYFDWNENDYMD] TEXT(8) ,"
                + "[N9012_GENSNSEIKBN] TEXT(1) ,"
                + "[N9012_GENSNSEIKBNNM] TEXT(20) ,"
                + "[N9012_RIYOKBN] TEXT(1) ,"
                + "[N9012_RIYOKBNNM] TEXT(20) ,"
                + "[N9012_RIYOKYFRIT] TEXT(3) ,"
                + "[N9012_RIYOSTRYMD] TEXT(8) ,"
                + "[N9012_RIYOENDYMD] TEXT(8) ,"
                + "[N9012_HYJNKBN] TEXT(1) ,"
                + "[N9012_HYJNKBNNM] TEXT(20) ,"
                + "[N9012_NFTNGK] TEXT(5) ,"
                + "[N9012_HYJNSTRYMD] TEXT(8) ,"
                + "[N9012_HYJNENDYMD] TEXT(8) ,"
                + "[N9012_TOKSINCHUKBN] TEXT(1) ,"
                + "[N9012_TOKSINCHUKBNNM] TEXT(20) ,"
                + "[N9012_TOKKAISAKBN] TEXT(1) ,"
                + "[N9012_TOKKAISAKBNNM] TEXT(20) ,"
                + "[N9012_TOKGENTAI] TEXT(1) ,"
                + "[N9012_TOKGENTAINM] TEXT(20) ,"
                + "[N9012_TOKSYOKUGENGAK] TEXT(4) ,"
                + "[N9012_TOKUNIKOGENGAK] TEXT(4) ,"
                + "[N9012_TOKUNIJUNGENGAK] TEXT(4) ,"
                + "[N9012_TOKJURTOKGENGAK] TEXT(4) ,"
                + "[N9012_TOKJURROUGENGAK] TEXT(4) ,"
                + "[N9012_TOKTATOGENGAK] TEXT(4) ,"
                + "[N9012_SIN1GENGAK] TEXT(4) ,"
                + "[N9012_SIN2GENGAK] TEXT(4) ,"
                + "[N9012_SIN3GENGAK] TEXT(4) ,"
                + "[N9012_TOKSTRYMD] TEXT(8) ,"
                + "[N9012_TOKENDYMD] TEXT(8) ,"
                + "[N9012_FUKUKEIGENRT] TEXT(5) ,"
                + "[N9012_FUKUSTRYMD] TEXT(8) ,"
                + "[N9012_FUKUENDYMD] TEXT(8) ,"
                + "[N9012_SKBFKIGSVCUSE] TEXT(1) ,"
                + "[N9012_SKBFKIGSVCUSENM] TEXT(20) ,"
                + "[N9012_KOKIHKNNO] TEXT(8) ,"
                + "[N9012_KOKIHIHKNNO] TEXT(8) ,"
                + "[N9012_KNPHKNNO] TEXT(8) ,"
                + "[N9012_KNPHIHKNNO] TEXT(20) ,"
                + "[N9012_KNPKJNNO] TEXT(10) ,"
                + "[N9012_YOBOUKBN] TEXT(1) ,"
                + "[N9012_YOBOUKBNNM] TEXT(20) ,"
                + "[N9012_YOBOUSTRYMD] TEXT(8) ,"
                + "[N9012_YOBOUENDYMD] TEXT(8) ,"
                + "[N9012_TOKUREITSKBN] TEXT(1) ,"
                + "[N9012_TOKUREITSKBNNM] TEXT(20) ,"
                + "[N9012_SISETUSZHKNNO] TEXT(6) ,"
                + "[N9012_TOKUREISTRYMD] TEXT(8) ,"
                + "[N9012_TOKUREIENDYMD] TEXT(8) ,"
                + "[N9012_NIWARISTRYMD] TEXT(8) ,"
                + "[N9012_NIWARIENDYMD] TEXT(8) ,"
                + "[N9012_TRANSKBN] TEXT(1) NOT NULL,"
                + "[N9012_TRANSDATE] DATETIME ,"
                + "[N9012_SINSAYM] TEXT(6) ,"
                + "[N9012_MEDIAKBN] TEXT(1) ,"
                + "[N9012_SYSUSERID] TEXT(8) NOT NULL,"
                + "[N9012_SYSREGDATE] DATETIME NOT NULL,"
                + "[N9012_SYSUPDDATE] DATETIME NOT NULL,"
                + "[N9012_DUMMY] TEXT(20) ,"
                + "CONSTRAINT [PrimaryKey] PRIMARY KEY ([N9012_FUKUSJMSNO],"
                + "[N9012_CREDATE],"
                + "[N9012_RECSEQ]));", odbcConn);
            // Built on the same connection as the other commands but not executed here; it runs
            // third, after the N9011 table and its index.
            return createCommand;
        }

        /// <summary>
        /// N9012インデックス作成クエリ作成
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeIndexN9012Query(OdbcConnection odbcConn)
        {

            // Mirrors the N9011 index on the N9012 table, and in the transaction it must follow
            // the command that creates N9012_HIHGSTSTBL.
            OdbcCommand createCommand = new OdbcCommand
                (@"CREATE INDEX [N9012_TRANSKBN]"
                + "ON [N9012_HIHGSTSTBL] ([N9012_TRANSKBN]);", odbcConn);
            return createCommand;
        }

        /// <summary>
        /// N9013テーブル作成クエリ作成
        /// </summary>
        /// <param name="odbcConn"></param>
        /// <returns></returns>
        private static OdbcCommand MakeTableN9013Query(OdbcConnection odbcConn)
        {
            // The single-column primary key on FUKUSJMSNO allows at most one row per value of that
            // column; this table gets no index and is created last.
            OdbcCommand createCommand = new OdbcCommand
                (@"CREATE TABLE [N9013_KANKSTTBL] ("
                + "[N9013_FUKUSJMSNO] TEXT (10) NOT NULL,"
                + "[N9013_KISAIHKNNO] TEXT (6) ,"
                + "[N9013_SYSUSERID] TEXT (8) NOT NULL,"
                + "[N9013_SYSREGDATE] DATETIME NOT NULL,"
                + "[N9013_SYSUPDDATE] DATETIME NOT NULL,"
                + "[N9013_DUMMY] TEXT (20),"
                + "CONSTRAINT [PrimaryKey] PRIMARY KEY ([N9013_FUKUSJMSNO]));", odbcConn);
            return createCommand;
        }
    }
}
