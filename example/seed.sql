-- Seed data for the SQL Server stand-in (stubs/SqlServerStandIn), loaded into SQLite when the example starts.
CREATE TABLE Fruit (FruitID INTEGER PRIMARY KEY, FruitName NVARCHAR(50) NOT NULL, Colour NVARCHAR(20), Favourite INTEGER NOT NULL DEFAULT 0);
INSERT INTO Fruit (FruitID, FruitName, Colour, Favourite) VALUES
 (1, 'Apple', 'Green', 1),
 (2, 'Apricot', 'Orange', 0),
 (3, 'Banana', 'Yellow', 0),
 (4, 'Blackberry', 'Black', 1),
 (5, 'Cherry', 'Red', 0),
 (6, 'Chili Pepper', 'Red', 0),
 (7, 'Clementine', 'Orange', 0),
 (8, 'Grape', 'Purple', 0),
 (9, 'Kiwi', 'Brown', 0),
 (10, 'Lime', 'Green', 1),
 (11, 'Lychee', 'Pink', 0),
 (12, 'Mango', 'Orange', 0),
 (13, 'Olive', 'Green', 0),
 (14, 'Papaya', 'Orange', 0),
 (15, 'Pear', 'Green', 0),
 (16, 'Plum', 'Purple', 0),
 (17, 'Red Delicious Apple', 'Red', 0);
