-- Schema of the count-stock-by-audit page. Run on an empty or existing database: it drops and recreates every table.
DROP TABLE IF EXISTS productlevel, staffrole, staffroleinventory, staffs, materials, unitlarge, materialunit, documenttype, document, docdetail, stockopening, stockcountconfig, numberformat;
CREATE TABLE productlevel (productlevelid INT PRIMARY KEY, productlevelcode VARCHAR(20) NOT NULL, productlevelname VARCHAR(100) NOT NULL);
CREATE TABLE staffrole (staffroleid INT PRIMARY KEY, staffrolename VARCHAR(50) NOT NULL, canpodocument TINYINT(1) NOT NULL DEFAULT 0,
  canapprovedocument TINYINT(1) NOT NULL DEFAULT 0, cancanceldocument TINYINT(1) NOT NULL DEFAULT 0);
CREATE TABLE staffroleinventory (staffroleid INT NOT NULL, productlevelid INT NOT NULL, PRIMARY KEY (staffroleid, productlevelid));
-- loginname is the user name the staff signs in with
CREATE TABLE staffs (staffid INT PRIMARY KEY, staffroleid INT NOT NULL, stafffirstname VARCHAR(50) NOT NULL, stafflastname VARCHAR(50) NOT NULL, loginname VARCHAR(50) NOT NULL UNIQUE);
CREATE TABLE materials (materialid INT PRIMARY KEY, materialcode VARCHAR(50) NOT NULL UNIQUE, materialname VARCHAR(100) NOT NULL);
CREATE TABLE unitlarge (unitlargeid INT PRIMARY KEY, unitlargename VARCHAR(50) NOT NULL);
CREATE TABLE materialunit (materialid INT NOT NULL, unitlargeid INT NOT NULL, defaultprice DECIMAL(18,4) NOT NULL DEFAULT 0,
  isdefault TINYINT(1) NOT NULL DEFAULT 0, PRIMARY KEY (materialid, unitlargeid));
-- movement: 1 adds to stock, -1 takes from it, 0 moves nothing
CREATE TABLE documenttype (documenttypeid INT PRIMARY KEY, documenttypename VARCHAR(50) NOT NULL, movement INT NOT NULL DEFAULT 0);
-- shopid is the inventory (productlevelid); currentaccessstaff is the staff working on the document
CREATE TABLE document (documentid INT NOT NULL, shopid INT NOT NULL, documenttypeid INT NOT NULL, documentnumber VARCHAR(30) NOT NULL DEFAULT '',
  documentdate DATE NOT NULL, documentstatus INT NOT NULL DEFAULT 0, documentnote VARCHAR(255) NOT NULL DEFAULT '', invoiceref VARCHAR(50) NOT NULL DEFAULT '',
  documentidref INT NOT NULL DEFAULT 0, docidrefshopid INT NOT NULL DEFAULT 0, insertstaffid INT NOT NULL DEFAULT 0, insertdate DATETIME NULL,
  updatestaffid INT NOT NULL DEFAULT 0, updatedate DATETIME NULL, approvestaffid INT NOT NULL DEFAULT 0, approvedate DATETIME NULL,
  cancelstaffid INT NOT NULL DEFAULT 0, canceldate DATETIME NULL, currentaccessstaff INT NOT NULL DEFAULT 0, PRIMARY KEY (documentid, shopid));
-- on a count document discountpercent holds the stock balance and amount the counted amount
CREATE TABLE docdetail (documentid INT NOT NULL, shopid INT NOT NULL, materialid INT NOT NULL, amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  discountpercent DECIMAL(18,4) NOT NULL DEFAULT 0, unitlargeid INT NOT NULL DEFAULT 0, PRIMARY KEY (documentid, shopid, materialid));
-- stock at the start of the month (stockdate = the 1st)
CREATE TABLE stockopening (shopid INT NOT NULL, materialid INT NOT NULL, stockdate DATE NOT NULL, amount DECIMAL(18,4) NOT NULL, PRIMARY KEY (shopid, materialid, stockdate));
CREATE TABLE stockcountconfig (shopid INT NOT NULL, materialid INT NOT NULL, PRIMARY KEY (shopid, materialid));
CREATE TABLE numberformat (langid INT PRIMARY KEY, materialqtyformat VARCHAR(30) NOT NULL);
