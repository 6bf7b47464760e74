-- PrintCsv.mdb: 帳票の CSV 定義のデータベース (SQLite、Access ドライバの代わり stubs/odbc で開く)
PRAGMA user_version = 0;
