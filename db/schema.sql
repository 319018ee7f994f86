CREATE TABLE languages (
  LangID INT NOT NULL PRIMARY KEY,
  LangName VARCHAR(50) NOT NULL,
  Culture VARCHAR(10) NOT NULL
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE property (
  PropertyID INT NOT NULL PRIMARY KEY,
  PropertyName VARCHAR(100) NOT NULL,
  CurrencyCode VARCHAR(3) NOT NULL
) DEFAULT CHARSET = utf8mb4;

-- AmountType 0, 1, 2, 3 or 100 chooses the row's setting links; Deleted rows are no longer listed.
CREATE TABLE promotionpricegroup (
  PriceGroupID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PromotionPriceName VARCHAR(100) NOT NULL,
  AmountType INT NOT NULL DEFAULT 0,
  NPromotionBaseOn INT NOT NULL DEFAULT 0,
  PriceToDate DATETIME NULL,
  Activated INT NOT NULL DEFAULT 1,
  Deleted INT NOT NULL DEFAULT 0
) DEFAULT CHARSET = utf8mb4;

INSERT INTO languages VALUES (1, 'English', 'en-US'), (2, 'ไทย', 'th-TH');
INSERT INTO property VALUES (1, 'Main Shop', 'THB');
INSERT INTO promotionpricegroup (PromotionPriceName, AmountType, NPromotionBaseOn, PriceToDate, Activated) VALUES
  ('Set Lunch', 0, 0, NULL, 1),
  ('Happy Hour 10%', 1, 0, '2099-12-31', 1),
  ('Member 20 Off', 2, 0, NULL, 0),
  ('Buy 2 Get 1', 3, 2, NULL, 1),
  ('Staff Commission', 100, 0, NULL, 0),
  ('New Year Sale', 1, 0, '2020-01-31', 1),
  ('Weekend Drinks', 2, 0, NULL, 0);
