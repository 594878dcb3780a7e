-- Schema of License.mdb, the database beside QUAROTO.exe (an SQLite file, opened through the ADODB stand-in).
-- The build lays License.mdb from this file when the output folder has none.

-- Registered clients: request 150 adds a row and mails its AuthorizationCode, request 160 reads it by SerialNo.
CREATE TABLE CAEPIPE_LEAD (SerialNo INTEGER, ClientName TEXT, CompanyName TEXT, PhoneNumber TEXT, Email TEXT, Country TEXT, IPAddress TEXT, AuthorizationCode INTEGER, ProductVersion TEXT);

-- One table a product for blockaccess and restrictusers (request 50), named as the product's registry key
-- after its first "\" (product SOFTWARE\NAME: table [NAME]); a row names a client and its IP address:
-- CREATE TABLE [NAME] (ClientName TEXT COLLATE NOCASE, IPAddress TEXT, StartDate TEXT, ExpiryDate TEXT);
