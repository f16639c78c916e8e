-- The host's dream database (B_db\B6ProDB.mdb): the tables, views and columns that Stepmail names.
CREATE TABLE 配信顧客リスト (顧客リストID INTEGER PRIMARY KEY, 顧客番号 INTEGER, シナリオID INTEGER, 分割番号 INTEGER DEFAULT 0,
  配信フラグ INTEGER DEFAULT 1, 削除フラグ BOOLEAN DEFAULT 0, 更新日時 DATETIME, 更新者 TEXT);
CREATE TABLE 配信予定リスト (リストID INTEGER PRIMARY KEY AUTOINCREMENT, 顧客リストID INTEGER, シリアルNo INTEGER, ステップNo INTEGER,
  送信日時 DATETIME, 分割番号 INTEGER DEFAULT 0, 更新日時 DATETIME, 更新者 TEXT);
CREATE TABLE 配信履歴リスト (履歴ID INTEGER PRIMARY KEY AUTOINCREMENT, 顧客リストID INTEGER, シリアルNo INTEGER, ステップID INTEGER,
  ステップNo INTEGER, 送信日時 DATETIME, 送信済フラグ BOOLEAN DEFAULT 0, PCGUID TEXT, 携帯GUID TEXT, 分割番号 INTEGER, 更新日時 DATETIME, 更新者 TEXT);
CREATE TABLE シナリオ (シナリオID INTEGER PRIMARY KEY, シナリオ名 TEXT, 配信フラグ BOOLEAN DEFAULT 1, 削除フラグ BOOLEAN DEFAULT 0,
  メールアカウント番号 INTEGER, 分割番号 INTEGER DEFAULT 0);
CREATE TABLE ステップ (ステップID INTEGER PRIMARY KEY AUTOINCREMENT, シナリオID INTEGER, ステップNo INTEGER, 配信対象 INTEGER,
  PC件名 TEXT, PC本文 TEXT, 携帯件名 TEXT, 携帯本文 TEXT, PC原稿配信可 INTEGER, 携帯原稿配信可 INTEGER, 削除フラグ BOOLEAN DEFAULT 0);
CREATE VIEW Q_シナリオステップ AS SELECT シナリオ.シナリオID, シナリオ.シナリオ名, シナリオ.配信フラグ AS シナリオ配信フラグ,
  シナリオ.削除フラグ AS シナリオ削除フラグ, シナリオ.メールアカウント番号, シナリオ.分割番号, ステップ.ステップID, ステップ.ステップNo,
  ステップ.削除フラグ AS ステップ削除フラグ, 配信対象, PC件名, PC本文, 携帯件名, 携帯本文, PC原稿配信可, 携帯原稿配信可
  FROM シナリオ INNER JOIN ステップ ON シナリオ.シナリオID = ステップ.シナリオID;
CREATE VIEW Q_配信顧客予定 AS SELECT 配信予定リスト.リストID, 配信予定リスト.シリアルNo, 配信予定リスト.顧客リストID, 配信顧客リスト.顧客番号,
  配信顧客リスト.シナリオID, 配信予定リスト.ステップNo, 配信予定リスト.送信日時, 配信予定リスト.分割番号,
  配信顧客リスト.配信フラグ AS 顧客配信フラグ, 配信顧客リスト.削除フラグ AS 顧客削除フラグ
  FROM 配信予定リスト INNER JOIN 配信顧客リスト ON 配信予定リスト.顧客リストID = 配信顧客リスト.顧客リストID;
CREATE TABLE 顧客マスタ (顧客番号 INTEGER PRIMARY KEY, 氏名 TEXT, 担当者 TEXT, 勤務先 TEXT, 部署名 TEXT, 役職 TEXT,
  Email送信 BOOLEAN DEFAULT 0, Email TEXT, Email送信2 BOOLEAN DEFAULT 0, Email2 TEXT, Email送信3 BOOLEAN DEFAULT 0, Email3 TEXT,
  携帯送信 BOOLEAN DEFAULT 0, 携帯Email TEXT, 携帯送信2 BOOLEAN DEFAULT 0, 携帯Email2 TEXT, 携帯送信3 BOOLEAN DEFAULT 0, 携帯Email3 TEXT);
CREATE TABLE 顧客マスタ2 (顧客番号 INTEGER PRIMARY KEY, 氏名 TEXT, 担当者 TEXT, 勤務先 TEXT, 部署名 TEXT, 役職 TEXT,
  Email送信 BOOLEAN DEFAULT 0, Email TEXT, Email送信2 BOOLEAN DEFAULT 0, Email2 TEXT, Email送信3 BOOLEAN DEFAULT 0, Email3 TEXT,
  携帯送信 BOOLEAN DEFAULT 0, 携帯Email TEXT, 携帯送信2 BOOLEAN DEFAULT 0, 携帯Email2 TEXT, 携帯送信3 BOOLEAN DEFAULT 0, 携帯Email3 TEXT);
CREATE TABLE ステップ送信テスト (テストID INTEGER PRIMARY KEY AUTOINCREMENT, シナリオID INTEGER, ステップNo INTEGER, 分割番号 INTEGER DEFAULT 0);
CREATE TABLE 固定キーマスタ (固定キー TEXT PRIMARY KEY, モード INTEGER, 固定キー定義 TEXT);
CREATE TABLE B_物件 (物件番号 INTEGER PRIMARY KEY, 物件分類 INTEGER, HP公開 BOOLEAN DEFAULT 0, 登録日 TEXT, 公開オプション INTEGER,
  元付業者No INTEGER, 客付業者No INTEGER);
CREATE TABLE B_業者 (業者番号 INTEGER PRIMARY KEY, 業者名 TEXT, Tel TEXT, Fax TEXT, Email TEXT, URL TEXT, 携帯電話 TEXT);
CREATE VIEW Q_元付業者 AS SELECT 業者番号 AS 元付業者番号, 業者名 AS 元付業者名, Tel AS 元付業者Tel, Fax AS 元付業者Fax,
  Email AS 元付業者Email, URL AS 元付業者URL, 携帯電話 AS 元付業者携帯電話 FROM B_業者;
CREATE VIEW Q_客付業者 AS SELECT 業者番号 AS 客付業者番号, 業者名 AS 客付業者名, Tel AS 客付業者Tel, Fax AS 客付業者Fax,
  Email AS 客付業者Email, URL AS 客付業者URL, 携帯電話 AS 客付業者携帯電話 FROM B_業者;
