-- Example data for the README's start: mail account 1 sends through the SMTP server on 127.0.0.1:2525 (no login).
INSERT INTO メールアカウントマスタ (番号,分割番号,名前,Email,アカウント名,パスワード,POP3,POP3ポート番号,SMTP認証アカウント,SMTP認証パスワード,SMTP,SMTPポート番号,SMTP認証,サーバーにコピー,保管日数,タイムアウト)
VALUES (1,0,'ステップ配信係','step@example.jp','step','','127.0.0.1',110,'','','127.0.0.1',2525,0,1,0,30);
