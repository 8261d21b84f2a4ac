-- The tables and columns of the auto-provisioning database that this library reads and writes (MariaDB).

CREATE TABLE IF NOT EXISTS ninja_schemes (
  GUID varchar(36) NOT NULL PRIMARY KEY,
  phoneId varchar(64) NOT NULL DEFAULT '',
  active tinyint(1) NOT NULL DEFAULT 1,
  deleted tinyint(1) NOT NULL DEFAULT 0,
  ACSActive tinyint(1) NOT NULL DEFAULT 0,
  fetchUrlSequence int NOT NULL DEFAULT 0,
  isBrand tinyint(1) NOT NULL DEFAULT 0,
  brandId int NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ninja_params (
  SchemeGUID varchar(36) NOT NULL DEFAULT '',
  paramsType int NOT NULL,
  messageType int NOT NULL DEFAULT 0,
  Params text,
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ninja_groups (
  GUID varchar(36) NOT NULL PRIMARY KEY,
  Params text,
  active tinyint(1) NOT NULL DEFAULT 1,
  Deleted tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ninja_account_credentials (
  accountGUID varchar(36) NOT NULL,
  CredentialsIndex int NOT NULL DEFAULT 0,
  Username varchar(255),
  Password varchar(255)
);

CREATE TABLE IF NOT EXISTS ninja_keys_request_customers (
  GUID varchar(36) NOT NULL PRIMARY KEY,
  CustomerNumber varchar(64),
  Company varchar(255)
);

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes (
  GUID varchar(36) NOT NULL PRIMARY KEY,
  CustomerGUID varchar(36),
  ShopCustomerGUID varchar(36),
  ShopInvoiceGUID varchar(36),
  ShopArticleGUID varchar(36),
  CustomerNumber varchar(64),
  InvoiceNumber varchar(64),
  SchemeGUID varchar(36),
  BrandID int NOT NULL DEFAULT 0,
  RequestedOn datetime,
  LicenseKey varchar(64) NOT NULL,
  LicenseCounter int NOT NULL DEFAULT 0,
  Factor int NOT NULL DEFAULT 0,
  IsActive tinyint(1) NOT NULL DEFAULT 0,
  IsTestKey tinyint(1) NOT NULL DEFAULT 0,
  LicenseDate datetime,
  ValidUntil datetime,
  Firstname varchar(255),
  Lastname varchar(255),
  Company varchar(255),
  CustomerNumber2 varchar(64),
  RoboTimeStamp datetime
);

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_phoneids (
  GUID varchar(36) NOT NULL PRIMARY KEY,
  LicenseKey varchar(64) NOT NULL,
  PhoneId varchar(64),
  MD5 varchar(64),
  PhoneStatus int NOT NULL DEFAULT 0,
  SoftwareVersion varchar(32),
  LocalIP varchar(64),
  WinUser varchar(255),
  LastVersionUpdate datetime,
  CreatedDate datetime,
  RoboTimeStamp datetime
);

CREATE TABLE IF NOT EXISTS ninja_files (
  SchemeGUID varchar(36) NOT NULL,
  FileName varchar(255) NOT NULL,
  FileBytes longblob,
  Deleted tinyint(1) NOT NULL DEFAULT 0
);
