-- Stepmail's send log (B_db\StepmailLogDB.mdb).
CREATE TABLE ログ (ID INTEGER PRIMARY KEY AUTOINCREMENT, 種類 INTEGER, 説明 TEXT, 日時 DATETIME, PC送信 TEXT, 携帯送信 TEXT,
  顧客リストID INTEGER, 顧客 TEXT, 顧客番号 INTEGER, 氏名 TEXT, シナリオ TEXT, シナリオID INTEGER, シナリオ名 TEXT,
  シリアルNo INTEGER, ステップNo INTEGER, 分割番号 INTEGER, 更新日時 DATETIME, 更新者 TEXT);
