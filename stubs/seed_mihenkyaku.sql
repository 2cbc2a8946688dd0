-- Sample unreturned-books database (SQLite) of the SQL Server stand-in: 未返却図書60sql and
-- 未返却図書sql. The program only backs it up and restores it.
CREATE TABLE [Ｔ＿未返却図書] ([ID] INTEGER, [生徒番号] INTEGER, [貸出日] TEXT);
INSERT INTO [Ｔ＿未返却図書] VALUES (1, 1001, '2024/03/01'), (4, 1003, '2024/03/05');
