// ADOX (Microsoft ADO Ext. for DDL and Security, msadox.dll) の代替 (stand-in)。
// パートが呼ぶメンバ (Catalog.ActiveConnection、Catalog.Tables、Table.Name) だけを、
// ADODB の代替の接続 (System.Data.Odbc) の上で行う。
// データベースの実体は SQLite なので、表の一覧はその接続 (開いているトランザクションの中) で
// sqlite_master から読む。Access の ADOX と同じく、表とビュー (クエリ) を並べる。
using System.Collections;
using System.Collections.Generic;

namespace ADOX
{
    public class Catalog
    {
        public object ActiveConnection { get; set; }

        public Tables Tables
        {
            get
            {
                var list = new List<Table>();
                var rs = ((ADODB.Connection)ActiveConnection).Execute("SELECT name FROM sqlite_master WHERE type IN ('table', 'view') ORDER BY name");
                for (; !rs.EOF; rs.MoveNext()) list.Add(new Table((string)rs.Fields[0].Value));
                return new Tables(list);
            }
        }
    }

    public class Tables : IEnumerable
    {
        private readonly List<Table> m_list;

        internal Tables(List<Table> list) { m_list = list; }

        public IEnumerator GetEnumerator() => m_list.GetEnumerator();
    }

    public class Table
    {
        internal Table(string name) { Name = name; }

        public string Name { get; }
    }
}
