// ADODB (Microsoft ActiveX Data Objects 2.x, msado15.dll) の代替 (stand-in)。
// COM の無い Mono で、パートが呼ぶメンバだけを System.Data.Odbc で行う。
// DSN 接続はそのまま、Jet OLEDB の接続文字列 (Provider=Microsoft.Jet.OLEDB.4.0;Data Source=X.mdb) は
// Access ドライバの代替 (stubs/odbc) の接続文字列 (Driver={Microsoft Access Driver (*.mdb)};DBQ=X.mdb) にして開く。
// BeginTrans 後のコマンドとレコードセットはすべてその接続のトランザクションの中で動く。
// Recordset は静的カーソル (開いたときの全行をメモリに持つ) で、RecordCount は本当の行数を返す。
// New ADODB.Connection / New ADODB.ConnectionClass / New ADODB.Recordset の型としても、
// CreateObject("ADODB.Recordset") (ProgId で探される) からも同じクラスを使う。
// エラーは ADO と同じ番号 (HRESULT) と文言の COMException で返す (Visual Basic の Err.Number / Err.Description)。
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.Odbc;
using System.Runtime.InteropServices;

namespace ADODB
{
    public enum CursorTypeEnum
    {
        adOpenKeyset = 1,
        adOpenStatic = 3,
    }

    public enum LockTypeEnum
    {
        adLockUnspecified = -1,
        adLockReadOnly = 1,
    }

    public enum CursorLocationEnum
    {
        adUseClient = 3,
    }

    internal static class AdoError
    {
        // adErrObjectClosed (3704)
        internal static COMException Closed() =>
            new COMException("オブジェクトが閉じている場合は、操作は許可されません。", unchecked((int)0x800A0E78));

        // XACT_E_NOTRANSACTION
        internal static COMException NoTransaction() =>
            new COMException("トランザクションがアクティブではありません。", unchecked((int)0x8004D00E));

        // adErrNoCurrentRecord (3021)
        internal static COMException NoCurrentRecord() =>
            new COMException("BOF と EOF のいずれかが True になっているか、または現在のレコードが削除されています。要求された操作には、現在のレコードが必要です。", unchecked((int)0x800A0BCD));

        // adErrItemNotFound (3265)
        internal static COMException ItemNotFound() =>
            new COMException("要求された名前、または序数に対応する項目がコレクションにありません。", unchecked((int)0x800A0CC1));
    }

    public class Connection
    {
        private OdbcConnection m_cn;
        private OdbcTransaction m_tran;

        public CursorLocationEnum CursorLocation { get; set; } = (CursorLocationEnum)2;

        /// <summary>
        /// Calling Open on a Connection that is already open opens a second ODBC connection here
        /// and replaces the first, whereas ADO raises an error for an object that is already open.
        /// </summary>
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            var cn = new OdbcConnection(ToOdbc(ConnectionString, UserID, Password));
            cn.Open();
            m_cn = cn;
        }

        // Jet OLEDB の接続文字列は Access ドライバの ODBC 接続文字列に、ユーザーとパスワードは UID / PWD にする。
        private static string ToOdbc(string cs, string user, string password)
        {
            var b = new DbConnectionStringBuilder { ConnectionString = cs };
            if (b.ContainsKey("Provider") && b.ContainsKey("Data Source"))
                cs = "Driver={Microsoft Access Driver (*.mdb)};DBQ=" + b["Data Source"];
            if (!string.IsNullOrEmpty(user)) cs += ";UID=" + user;
            if (!string.IsNullOrEmpty(password)) cs += ";PWD=" + password;
            return cs;
        }

        // ドライバが答えるデータベース名 (Access では .mdb のパスから拡張子を除いたもの)
        public string DefaultDatabase => Open_().Database;

        public void Close()
        {
            var cn = Open_();
            m_tran = null;
            m_cn = null;
            cn.Close();
        }

        public int BeginTrans()
        {
            m_tran = Open_().BeginTransaction();
            return 1;
        }

        public void CommitTrans()
        {
            Transaction().Commit();
            m_tran = null;
        }

        public void RollbackTrans()
        {
            Transaction().Rollback();
            m_tran = null;
        }

        private OdbcTransaction Transaction()
        {
            Open_();
            return m_tran ?? throw AdoError.NoTransaction();
        }

        // 行を返す文はその行を持つ Recordset を、それ以外は閉じた Recordset を返す。
        public Recordset Execute(string CommandText)
        {
            var rs = new Recordset();
            rs.Load(Run(CommandText));
            return rs;
        }

        internal OdbcDataReader Run(string sql)
        {
            var cmd = new OdbcCommand(sql, Open_(), m_tran);
            return cmd.ExecuteReader();
        }

        internal OdbcConnection Open_() => m_cn ?? throw AdoError.Closed();
    }

    public class ConnectionClass : Connection
    {
    }

    [ProgId("ADODB.Recordset")]
    public class Recordset
    {
        private string[] m_names;
        private List<object[]> m_rows;
        private int m_pos;

        /// <summary>
        /// CursorType, LockType and Options are ignored, so every recordset is a static, read-only
        /// copy held in memory, whereas ADO opens the cursor and lock type requested.
        /// </summary>
        public void Open(object Source, object ActiveConnection, CursorTypeEnum CursorType = (CursorTypeEnum)(-1), LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            // ActiveConnection must be a Connection object here, so a connection string fails the
            // cast, whereas ADO accepts a connection string and opens a connection from it.
            Load(((Connection)ActiveConnection).Run((string)Source));
        }

        internal void Load(OdbcDataReader rdr)
        {
            using (rdr)
            {
                if (rdr.FieldCount == 0) return;
                var names = new string[rdr.FieldCount];
                for (int i = 0; i < names.Length; i++) names[i] = rdr.GetName(i);
                var rows = new List<object[]>();
                while (rdr.Read())
                {
                    var row = new object[names.Length];
                    rdr.GetValues(row);
                    rows.Add(row);
                }
                m_names = names;
                m_rows = rows;
                m_pos = 0;
            }
        }

        public void Close()
        {
            Rows();
            m_rows = null;
            m_names = null;
        }

        public bool EOF => m_pos >= Rows().Count;

        public int RecordCount => Rows().Count;

        public void MoveNext()
        {
            if (EOF) throw AdoError.NoCurrentRecord();
            m_pos++;
        }

        public void MoveLast() => m_pos = Rows().Count - 1;

        public Fields Fields
        {
            get { Rows(); return new Fields(this); }
        }

        private List<object[]> Rows() => m_rows ?? throw AdoError.Closed();

        internal string[] Names => m_names;

        internal object Value(int i)
        {
            if (EOF || m_pos < 0) throw AdoError.NoCurrentRecord();
            return m_rows[m_pos][i];
        }
    }

    public class Fields
    {
        private readonly Recordset m_rs;

        internal Fields(Recordset rs) { m_rs = rs; }

        public int Count => m_rs.Names.Length;

        // 名前 (大文字小文字は区別しない) または序数で列を返す
        public Field this[object Index]
        {
            get
            {
                var names = m_rs.Names;
                if (Index is string name)
                {
                    for (int i = 0; i < names.Length; i++)
                        if (string.Equals(names[i], name, StringComparison.OrdinalIgnoreCase)) return new Field(m_rs, i);
                    throw AdoError.ItemNotFound();
                }
                int n = Convert.ToInt32(Index);
                if (n < 0 || n >= names.Length) throw AdoError.ItemNotFound();
                return new Field(m_rs, n);
            }
        }

    }

    public class Field
    {
        private readonly Recordset m_rs;
        private readonly int m_index;

        internal Field(Recordset rs, int index) { m_rs = rs; m_index = index; }

        // 現在の行の値 (Null は DBNull)
        public object Value => m_rs.Value(m_index);
    }
}
