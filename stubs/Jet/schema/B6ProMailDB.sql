-- The host's mail database (B_db\B6ProMailDB.mdb): mail accounts and the stored mails (unnumbered and division 2).
CREATE TABLE メールアカウントマスタ (番号 INTEGER, 分割番号 INTEGER DEFAULT 0, 名前 TEXT, Email TEXT, アカウント名 TEXT, パスワード TEXT,
  POP3 TEXT, POP3ポート番号 INTEGER, SMTP認証アカウント TEXT, SMTP認証パスワード TEXT, SMTP TEXT, SMTPポート番号 INTEGER,
  SMTP認証 INTEGER, サーバーにコピー BOOLEAN DEFAULT 0, 保管日数 INTEGER, タイムアウト INTEGER, PRIMARY KEY (番号, 分割番号));
CREATE TABLE メールフォルダ (GOID TEXT PRIMARY KEY, 顧客番号 INTEGER, フラグ INTEGER, 重要度 INTEGER, 受信日 TEXT, 受信時間 TEXT, 件名 TEXT,
  差出人 TEXT, アドレス TEXT, 添付ファイル数 INTEGER, 保存フォルダ TEXT, アカウントID INTEGER, 担当ID INTEGER, 分類 INTEGER, PIN BOOLEAN DEFAULT 0);
CREATE TABLE メールフォルダ2 (GOID TEXT PRIMARY KEY, 顧客番号 INTEGER, フラグ INTEGER, 重要度 INTEGER, 受信日 TEXT, 受信時間 TEXT, 件名 TEXT,
  差出人 TEXT, アドレス TEXT, 添付ファイル数 INTEGER, 保存フォルダ TEXT, アカウントID INTEGER, 担当ID INTEGER, 分類 INTEGER, PIN BOOLEAN DEFAULT 0);
