-- N_ValderiaDB.mdb: 帳票印刷のデータベース (SQLite、Access ドライバの代わり stubs/odbc で開く)
PRAGMA user_version = 0;
