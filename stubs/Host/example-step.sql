-- Example data for the README's start: scenario 1 (account 1) with two steps; customer 1 (two PC addresses and a
-- mobile one) and customer 2 (PC only); step 1 is due an hour ago, step 2 in seven days.
INSERT INTO シナリオ (シナリオID,シナリオ名,配信フラグ,削除フラグ,メールアカウント番号,分割番号) VALUES (1,'来店お礼',1,0,1,0);
INSERT INTO ステップ (シナリオID,ステップNo,配信対象,PC件名,PC本文,携帯件名,携帯本文,PC原稿配信可,携帯原稿配信可,削除フラグ) VALUES
 (1,1,3,'[[ %顧客名% ]] 様 ご来店ありがとうございました','[[ %会社名% ]] です。ﾃｽﾄ 物件 [[ %全物件数% ]] 件をご用意しています。','ご来店お礼','[[ %会社名% ]] です。',1,1,0),
 (1,2,1,'その後いかがですか','[[ %会社名% ]] です。',NULL,NULL,1,0,0);
INSERT INTO 顧客マスタ (顧客番号,氏名,担当者,勤務先,部署名,役職,Email送信,Email,Email送信2,Email2,Email送信3,Email3,携帯送信,携帯Email,携帯送信2,携帯Email2,携帯送信3,携帯Email3) VALUES
 (101,'山田 太郎','佐藤','','','',1,'taro@example.jp',1,'taro.home@example.jp',0,'',1,'taro@mobile.example.jp',0,'',0,''),
 (102,'鈴木 花子','佐藤','','','',1,'hanako@example.jp',0,'',0,'',0,'',0,'',0,'');
INSERT INTO 配信顧客リスト (顧客リストID,顧客番号,シナリオID,分割番号,配信フラグ,削除フラグ) VALUES (1,101,1,0,1,0),(2,102,1,0,1,0);
INSERT INTO 配信予定リスト (顧客リストID,シリアルNo,ステップNo,送信日時,分割番号) VALUES
 (1,1,1,datetime('now','localtime','-1 hour'),0),(1,1,2,datetime('now','localtime','+7 days'),0),
 (2,2,1,datetime('now','localtime','-1 hour'),0),(2,2,2,datetime('now','localtime','+7 days'),0);
INSERT INTO B_物件 (物件番号,物件分類,HP公開,登録日,公開オプション,元付業者No,客付業者No) VALUES (1,0,1,'26/12/01',0,0,0),(2,2,0,'26/12/01',0,0,0);
