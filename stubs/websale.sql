-- The table that the web-sale import stand-in fills: one row a cell of the DataOutput table.
CREATE TABLE IF NOT EXISTS MelvilorWebSaleData (
  ProductLevelID int NOT NULL,
  SaleDate date NOT NULL,
  ColumnName varchar(100) NOT NULL,
  ColumnValue varchar(100),
  UpdateDate varchar(50),
  PRIMARY KEY (ProductLevelID, SaleDate, ColumnName)
);
