-- Schema and seed of the purchase-request screen (MariaDB). Loaded into the local
-- database and, with the same content, into the head-office database.

CREATE TABLE shops (
  ShopID INT PRIMARY KEY,
  ShopName VARCHAR(100) NOT NULL,
  IsInventory TINYINT NOT NULL DEFAULT 1
);

-- Which inventories a staff role may use; IsDefault marks the role's default one.
CREATE TABLE staffroleinventory (
  StaffRoleID INT NOT NULL,
  ShopID INT NOT NULL,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffRoleID, ShopID)
);

-- Address and database of the head-office server a shop works through.
CREATE TABLE ipconnection (
  ShopID INT PRIMARY KEY,
  IPConnection VARCHAR(100) NOT NULL,
  DatabaseName VARCHAR(100) NOT NULL
);

-- Settings. ProgramTypeID 3: 16 show company list, 20 template feature,
-- 21 PO connection mode (0 local, 99 head office), 22 VAT rate in percent.
-- ProgramTypeID 1: 1 currency format, 2 quantity format, KeyID = LangID.
CREATE TABLE ProgramPropertyValue (
  ProgramTypeID INT NOT NULL,
  PropertyID INT NOT NULL,
  KeyID INT NOT NULL,
  PropertyValue VARCHAR(100) NOT NULL,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
);

CREATE TABLE companyprofile (
  CompanyID INT PRIMARY KEY,
  CompanyName VARCHAR(100)
);

CREATE TABLE staffs (
  StaffID INT PRIMARY KEY,
  StaffCode VARCHAR(50) NOT NULL UNIQUE,
  StaffPassword VARCHAR(100) NOT NULL,
  StaffFirstName VARCHAR(100) NOT NULL,
  StaffLastName VARCHAR(100) NOT NULL,
  StaffRoleID INT NOT NULL,
  LangID INT NOT NULL DEFAULT 1,
  InventoryID INT NOT NULL DEFAULT 1
);

-- PermissionItemID: 18 create purchase documents, 19 approve, 20 cancel.
CREATE TABLE staffpermission (
  StaffRoleID INT NOT NULL,
  PermissionItemID INT NOT NULL,
  PRIMARY KEY (StaffRoleID, PermissionItemID)
);

CREATE TABLE currentstaffaccessdocument (
  StaffID INT NOT NULL,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL
);

-- DocumentTypeHeader starts each document number: header, yyMM, running number.
CREATE TABLE documenttype (
  DocumentTypeID INT PRIMARY KEY,
  DocumentTypeName VARCHAR(100) NOT NULL,
  DocumentTypeHeader VARCHAR(10) NOT NULL
);

CREATE TABLE documenttypeproperty (
  DocumentTypeID INT PRIMARY KEY,
  CanEditOnlyAmount INT NOT NULL DEFAULT 0,
  NewDocumentOnlyFromTemplate INT NOT NULL DEFAULT 0,
  DisplayLastOrderAmountInDocDetail INT NOT NULL DEFAULT 0
);

CREATE TABLE vendorgroup (
  VendorGroupID INT PRIMARY KEY,
  VendorGroupName VARCHAR(100) NOT NULL,
  ShopID INT NOT NULL
);

-- VendorTypeID 2: supplier.
CREATE TABLE vendors (
  VendorID INT PRIMARY KEY,
  VendorGroupID INT NOT NULL,
  ShopID INT NOT NULL,
  VendorTypeID INT NOT NULL DEFAULT 2,
  VendorName VARCHAR(100) NOT NULL,
  VendorTermOfPayment INT NOT NULL DEFAULT 0,
  VendorCreditDay INT NOT NULL DEFAULT 0
);

-- MaterialTaxType: 0 N no VAT, 1 E VAT included in the price, 2 V VAT added to the price.
CREATE TABLE materials (
  MaterialID INT PRIMARY KEY,
  MaterialCode VARCHAR(50) NOT NULL UNIQUE,
  MaterialName VARCHAR(100) NOT NULL,
  MaterialTaxType INT NOT NULL DEFAULT 0,
  AddAmount DECIMAL(18,4) NOT NULL DEFAULT 1
);

CREATE TABLE materialunit (
  MaterialID INT NOT NULL,
  UnitLargeID INT NOT NULL,
  UnitLargeName VARCHAR(50) NOT NULL,
  DefaultPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID, UnitLargeID)
);

CREATE TABLE mappingsuppliermaterialcode (
  MaterialCode VARCHAR(50) NOT NULL,
  SupplierMaterialCode VARCHAR(50) NOT NULL
);

-- DocumentStatus: 0 temporary, 1 working, 2 approved, 3 ordered, 4 received, 99 cancelled.
CREATE TABLE document (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentRunNumber INT NOT NULL,
  DocumentNumber VARCHAR(30) NOT NULL,
  DocumentStatus INT NOT NULL DEFAULT 0,
  DocumentDate DATETIME NOT NULL,
  DueDate DATETIME NULL,
  InventoryID INT NOT NULL,
  VendorID INT NOT NULL DEFAULT 0,
  VendorGroupID INT NOT NULL DEFAULT 0,
  VendorShopID INT NOT NULL DEFAULT 0,
  TermOfPayment INT NOT NULL DEFAULT 0,
  CreditDay INT NOT NULL DEFAULT 0,
  InvoiceRef VARCHAR(100) NOT NULL DEFAULT '',
  DocumentNote VARCHAR(500) NOT NULL DEFAULT '',
  DocumentHeader INT NOT NULL DEFAULT 0,
  TemplateID INT NOT NULL DEFAULT 0,
  TemplateShopID INT NOT NULL DEFAULT 0,
  InsertStaffID INT NOT NULL DEFAULT 0,
  UpdateStaffID INT NOT NULL DEFAULT 0,
  ApproveStaffID INT NOT NULL DEFAULT 0,
  CancelStaffID INT NOT NULL DEFAULT 0,
  InsertDate DATETIME NULL,
  UpdateDate DATETIME NULL,
  ApproveDate DATETIME NULL,
  CancelDate DATETIME NULL,
  PRIMARY KEY (DocumentID, ShopID)
);

CREATE TABLE docdetail (
  DocDetailID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  UnitLargeID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  PricePerUnit DECIMAL(18,4) NOT NULL,
  DiscountAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  DiscountPercent DECIMAL(18,4) NOT NULL DEFAULT 0,
  VATType INT NOT NULL DEFAULT 0
);

CREATE TABLE documenttemplate (
  TemplateID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  TemplateName VARCHAR(100) NOT NULL,
  LockAddNewDocDetail INT NOT NULL DEFAULT 0,
  PRIMARY KEY (TemplateID, ShopID)
);

CREATE TABLE documenttemplatedetail (
  TemplateID INT NOT NULL,
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  UnitLargeID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL
);

INSERT INTO shops VALUES (1, 'Main Store', 1), (2, 'Kitchen Store', 1);
INSERT INTO staffroleinventory VALUES (1, 1, 1), (1, 2, 0), (2, 1, 1), (2, 2, 0), (3, 1, 1);
INSERT INTO ipconnection VALUES (1, '127.0.0.1', 'posinventoryhq'), (2, '127.0.0.1', 'posinventoryhq');
INSERT INTO ProgramPropertyValue VALUES
  (3, 16, 1, '1'), (3, 20, 1, '1'), (3, 21, 1, '0'), (3, 22, 1, '7'),
  (1, 1, 1, '#,##0.00'), (1, 2, 1, '#,##0.00'), (1, 1, 2, '#,##0.00'), (1, 2, 2, '#,##0.00');
INSERT INTO companyprofile VALUES (1, 'Main Company Ltd.'), (2, 'Kitchen Company Ltd.');

-- Passwords are the SHA1 hash (upper-case hex) of: manager 'manager1', buyer 'buyer1', clerk 'clerk1'.
INSERT INTO staffs VALUES
  (1, 'manager', UPPER(SHA1('manager1')), 'Mana', 'Manager', 1, 1, 1),
  (2, 'buyer', UPPER(SHA1('buyer1')), 'Bua', 'Buyer', 2, 1, 1),
  (3, 'clerk', UPPER(SHA1('clerk1')), 'Cleo', 'Clerk', 3, 1, 1);
INSERT INTO staffpermission VALUES (1, 18), (1, 19), (1, 20), (2, 18), (3, 18);

INSERT INTO documenttype VALUES (63, 'Purchase Request', 'PR');
INSERT INTO documenttypeproperty VALUES (1, 0, 0, 0), (63, 0, 0, 0);

INSERT INTO vendorgroup VALUES (1, 'Food Suppliers', 1), (2, 'Packaging Suppliers', 1);
INSERT INTO vendors VALUES
  (1, 1, 1, 2, 'Fresh Farm Co.', 1, 30),
  (2, 1, 1, 2, 'Sea Food Trading', 2, 45),
  (3, 2, 1, 2, 'Box and Bag Ltd.', 0, 0);

INSERT INTO materials VALUES
  (1, 'M001', 'Rice 5 kg', 0, 1),
  (2, 'M002', 'Cooking Oil', 1, 2),
  (3, 'M003', 'Paper Box', 2, 10);
INSERT INTO materialunit VALUES
  (1, 1, 'Bag', 150, 1), (1, 2, 'Pack of 4', 560, 0),
  (2, 3, 'Bottle', 50, 1),
  (3, 4, 'Piece', 5, 1), (3, 5, 'Carton', 450, 0);
INSERT INTO mappingsuppliermaterialcode VALUES ('M001', 'FF-RICE-5'), ('M003', 'BB-BOX-S');

INSERT INTO documenttemplate VALUES (1, 1, 63, 'Weekly rice and oil', 1);
INSERT INTO documenttemplatedetail VALUES (1, 1, 1, 1, 4), (1, 1, 2, 3, 6);
