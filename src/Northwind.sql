CREATE TABLE Orders (
    OrderID integer PRIMARY KEY,
    CustomerID nchar(5),
    EmployeeID int,
    OrderDate datetime,
    Freight money,
    ShipName nvarchar(40),
    ShipCountry nvarchar(15)
);
INSERT INTO Orders VALUES (10248, 'VINET', 5, '1996-07-04 00:00:00', 32.38, 'Vins et alcools Chevalier', 'France');
INSERT INTO Orders VALUES (10249, 'TOMSP', 6, '1996-07-05 00:00:00', 11.61, 'Toms Spezialitäten', 'Germany');
INSERT INTO Orders VALUES (10250, 'HANAR', 4, '1996-07-08 00:00:00', 65.83, 'Hanari Carnes', 'Brazil');
INSERT INTO Orders VALUES (10251, 'VICTE', 3, '1996-07-08 00:00:00', 41.34, 'Victuailles en stock', 'France');
INSERT INTO Orders VALUES (10252, 'SUPRD', 4, '1996-07-09 00:00:00', 51.3, 'Suprêmes délices', 'Belgium');
