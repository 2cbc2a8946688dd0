-- Sample library database (SQLite), the seed of the Access stand-in's Sp_dbv50.mdb and of the SQL
-- Server stand-in's Sp_dbv60sql and Sp_dbv50sql. Reservations (Ｔ＿予約) that the three checks
-- must find: books 9 and 10 are missing from Ｔ＿図書, book 3 is withdrawn (除籍フラグ 1), student
-- 1999 is missing from Ｔ＿生徒. The other three reservations stay.
CREATE TABLE [Ｔ＿図書] ([ID] INTEGER PRIMARY KEY, [登録番号] TEXT, [除籍フラグ] INTEGER);
CREATE TABLE [Ｔ＿図書詳細] ([ID] INTEGER, [書名] TEXT);
CREATE TABLE [Ｔ＿生徒] ([生徒番号] INTEGER PRIMARY KEY);
CREATE TABLE [Ｔ＿予約] ([予約日] TEXT, [ID] INTEGER, [生徒番号] INTEGER);
INSERT INTO [Ｔ＿図書] VALUES (1, 'A0001', 0), (2, 'A0002', 0), (3, 'A0003', 1), (4, 'A0004', 0);
INSERT INTO [Ｔ＿図書詳細] VALUES (1, '吾輩は猫である'), (2, '坊っちゃん'), (3, 'こころ'), (4, '三四郎');
INSERT INTO [Ｔ＿生徒] VALUES (1001), (1002), (1003);
INSERT INTO [Ｔ＿予約] VALUES
  ('2024/04/10', 1, 1001), ('2024/04/11', 2, 1002), ('2024/04/12', 4, 1003),
  ('2024/04/15', 9, 1001), ('2024/04/16', 10, 1003),
  ('2024/04/17', 3, 1002),
  ('2024/04/18', 2, 1999);
