-- One row a car's visit: in at InputDateTime, out at OutputDateTime (NULL while still parked).
CREATE TABLE IF NOT EXISTS OrchidHistory (
  IDGenCode VARCHAR(50) NOT NULL PRIMARY KEY,
  IDCompany VARCHAR(50) NOT NULL,
  LicensePlate VARCHAR(50),
  InputDateTime DATETIME,
  OutputDateTime DATETIME,
  PayMoney INT,
  Discount INT,
  DiscountCode VARCHAR(50),
  BillNumber VARCHAR(50),
  Status VARCHAR(20)
) DEFAULT CHARSET = utf8mb4;
