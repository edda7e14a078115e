-- Sample data for the example and the tests: 23 products in three categories.
CREATE TABLE Products (
    ProductID INT NOT NULL PRIMARY KEY,
    ProductName NVARCHAR(40) NOT NULL,
    Category NVARCHAR(20) NOT NULL,
    Price DECIMAL(10, 2) NOT NULL
);
INSERT INTO Products (ProductID, ProductName, Category, Price) VALUES
(1, 'Green Tea', 'Beverages', 12.5),
(2, 'Black Coffee', 'Beverages', 18),
(3, 'Lemonade', 'Beverages', 9.75),
(4, 'Ginger Ale', 'Beverages', 11),
(5, 'Mango Juice', 'Beverages', 14.25),
(6, 'Hot Cocoa', 'Beverages', 16),
(7, 'Mineral Water', 'Beverages', 6.5),
(8, 'Soy Sauce', 'Condiments', 7.8),
(9, 'Chili Paste', 'Condiments', 21),
(10, 'Mustard', 'Condiments', 8.4),
(11, 'Sesame Oil', 'Condiments', 25.5),
(12, 'Rice Vinegar', 'Condiments', 10),
(13, 'Oyster Sauce', 'Condiments', 19.9),
(14, 'Curry Powder', 'Condiments', 23),
(15, 'Honey', 'Condiments', 30),
(16, 'Smoked Salmon', 'Seafood', 45),
(17, 'Dried Shrimp', 'Seafood', 28.6),
(18, 'Crab Meat', 'Seafood', 52),
(19, 'Tuna Flakes', 'Seafood', 13.2),
(20, 'Squid Rings', 'Seafood', 22.4),
(21, 'Mussels', 'Seafood', 17.75),
(22, 'Seaweed Sheets', 'Seafood', 9.1),
(23, 'Fish Balls', 'Seafood', 15);
