CREATE TABLE LicensingCodes (LicenseKey TEXT PRIMARY KEY, CustomerNumber TEXT, Firstname TEXT, Lastname TEXT, Company TEXT, SchemeGUID TEXT, BrandID INTEGER, ShopArticleGUID TEXT, IsTestKey BOOLEAN, IsActive BOOLEAN, LicenseDate DATETIME, ValidUntil DATETIME, InvoiceNumber TEXT, LicenseCounterOrig INTEGER);
CREATE TABLE LicensingCodesPhoneIDs (PhoneIdGUID TEXT PRIMARY KEY, LicenseKey TEXT, LicID TEXT, PhoneStatus INTEGER, Initiated BOOLEAN DEFAULT 0);
CREATE TABLE LicensingCodesParams (LicenseKey TEXT, Name TEXT, Value TEXT);
CREATE TABLE LicenseLog (LicenseKey TEXT, LicID TEXT, SoftwareVersion TEXT, PhoneStatus INTEGER, RegUnregReason INTEGER, Note TEXT, CreatedAt DATETIME);
CREATE TABLE Schemes (GUID TEXT PRIMARY KEY, IsBrand BOOLEAN);
CREATE TABLE SchemeParams (SchemeGUID TEXT, Name TEXT, Value TEXT);
