-- Sample Optima company database for the SQL Server stand-in: only the tables and columns
-- that JK_Eksport_Ceneo's queries and dbo.JK_DostepneMagTwr name. Default settings: warehouse
-- "Magazyn", eShop 2, price number 5, image attribute 49.
CREATE TABLE CDN.TwrGrupy (TwG_GIDNumer INTEGER PRIMARY KEY, TwG_GrONumer INTEGER, TwG_Kod TEXT);
CREATE TABLE CDN.Magazyny (Mag_MagId INTEGER PRIMARY KEY, Mag_Symbol TEXT);
CREATE TABLE CDN.Producenci (Prd_PrdId INTEGER PRIMARY KEY, Prd_Nazwa TEXT);
CREATE TABLE CDN.Towary (Twr_TwrId INTEGER PRIMARY KEY, Twr_Kod TEXT, Twr_Nazwa TEXT, Twr_NieAktywny INTEGER, Twr_URL TEXT,
  Twr_NumerKat TEXT, Twr_EAN TEXT, Twr_Opis TEXT, Twr_JM TEXT, Twr_PrdID INTEGER, Twr_WagaKG REAL);
CREATE TABLE CDN.TwrESklep (Twes_TwrID INTEGER, Twes_Udostepnij INTEGER, Twes_TwGGIDNumer INTEGER);
CREATE TABLE CDN.TwrJezykObcy (TwrJ_TwrID INTEGER, TwrJ_eSklepID INTEGER, TwrJ_NazwaHTML TEXT, TwrJ_OpisHTML TEXT);
CREATE TABLE CDN.TwrCeny (TwC_TwrID INTEGER, TwC_TwCNumer INTEGER, TwC_Wartosc REAL);
CREATE TABLE CDN.TraSElem (TrS_TrSID INTEGER PRIMARY KEY, TrS_TrSIdDost INTEGER, TrS_TwrId INTEGER, TrS_MagId INTEGER,
  TrS_Ilosc REAL, TrS_Wartosc REAL, TrS_Data TEXT);
CREATE TABLE CDN.DefAtrybuty (DeA_DeAId INTEGER PRIMARY KEY, DeA_Kod TEXT);
CREATE TABLE CDN.TwrAtrybuty (TwA_TwAId INTEGER PRIMARY KEY, TwA_DeAId INTEGER, TwA_TwrId INTEGER, TwA_DABID INTEGER);
CREATE TABLE CDN.DaneBinarne (DAB_DABID INTEGER PRIMARY KEY, DAB_Wartosc BLOB);

INSERT INTO CDN.TwrGrupy VALUES (1, 0, 'Dom'), (2, 1, 'Kuchnia'), (3, 1, 'Ogród');
INSERT INTO CDN.Magazyny VALUES (1, 'Magazyn'), (2, 'Hurtownia');
INSERT INTO CDN.Producenci VALUES (1, 'Ceramika Bolesławiec');
-- 1 to 3 reach the feed; 4 is inactive, 5 not shared, 6 only in Hurtownia, 7 only in eShop 3.
INSERT INTO CDN.Towary VALUES
  (1, 'KUBEK-01', 'Kubek ceramiczny', 0, 'http://sklep.example/kubek', 'KB-01', '5901234123457', 'Kubek', 'szt', 1, 0.35),
  (2, 'TALERZ-02', 'Talerz płaski', 0, 'http://sklep.example/talerz', 'TL-02', '5901234123464', 'Talerz', 'szt', NULL, 0.6),
  (3, 'DONICZKA-03', 'Doniczka żółta', 0, 'http://sklep.example/doniczka', 'DN-03', '5901234123471', 'Doniczka', 'szt', NULL, NULL),
  (4, 'DZBANEK-04', 'Dzbanek', 1, 'http://sklep.example/dzbanek', 'DZ-04', '5901234123488', 'Dzbanek', 'szt', 1, 1),
  (5, 'MISKA-05', 'Miska', 0, 'http://sklep.example/miska', 'MS-05', '5901234123495', 'Miska', 'szt', 1, 0.4),
  (6, 'GARNEK-06', 'Garnek', 0, 'http://sklep.example/garnek', 'GR-06', '5901234123501', 'Garnek', 'szt', 1, 2),
  (7, 'PATELNIA-07', 'Patelnia', 0, 'http://sklep.example/patelnia', 'PT-07', '5901234123518', 'Patelnia', 'szt', 1, 1.2);
INSERT INTO CDN.TwrESklep VALUES (1, 1, 2), (2, 1, 2), (3, 1, 3), (4, 1, 2), (5, 0, 2), (6, 1, 2), (7, 1, 2);
INSERT INTO CDN.TwrJezykObcy VALUES
  (1, 2, 'Kubek ceramiczny 300 ml', '<p>Kubek z uchem.</p>'), (2, 2, 'Talerz płaski 26 cm', '<p>Talerz.</p>'),
  (3, 2, ' ', '<p>Doniczka.</p>'), (4, 2, 'Dzbanek', '<p>Dzbanek.</p>'), (5, 2, 'Miska', '<p>Miska.</p>'),
  (6, 2, 'Garnek', '<p>Garnek.</p>'), (7, 3, 'Patelnia', '<p>Patelnia.</p>');
INSERT INTO CDN.TwrCeny VALUES (1, 1, 10), (1, 5, 12.5), (2, 5, 24.99), (3, 5, 19.9), (4, 5, 30), (5, 5, 15), (6, 5, 60), (7, 5, 45);
-- Deliveries (TrS_TrSIdDost = TrS_TrSID) and one issue from the first: 10 - 3 cups stay.
INSERT INTO CDN.TraSElem VALUES (1, 1, 1, 1, 10, 80, '2026-01-10'), (2, 1, 1, 1, 3, 24, '2026-02-01'),
  (3, 3, 2, 1, 5, 90, '2026-01-10'), (4, 4, 3, 1, 8, 64, '2026-01-10'), (5, 5, 4, 1, 2, 40, '2026-01-10'),
  (6, 6, 5, 1, 4, 40, '2026-01-10'), (7, 7, 6, 2, 3, 120, '2026-01-10'), (8, 8, 7, 1, 6, 180, '2026-01-10');
INSERT INTO CDN.DefAtrybuty VALUES (49, 'ZDJĘCIE'), (50, 'KOLOR');
INSERT INTO CDN.TwrAtrybuty VALUES (1, 49, 1, 1), (2, 49, 1, 2), (3, 50, 2, 3), (4, 49, 5, 4), (5, 49, 2, 4);
INSERT INTO CDN.DaneBinarne VALUES (1, X'ffd8ffe000104a46494600010100000100010000ffdb004300100b0c0e0c0a100e0d0e1211101318281a181616183123251d283a333d3c3933383740485c4e404457453738506d51575f626768673e4d71797064785c656763ffc0000b080001000101011100ffc40014000100000000000000000000000000000007ffc40014100100000000000000000000000000000000ffda0008010100003f00407fffd9'),
  (2, X'ffd8ffe000104a46494600010100000100010000ffdb004300100b0c0e0c0a100e0d0e1211101318281a181616183123251d283a333d3c3933383740485c4e404457453738506d51575f626768673e4d71797064785c656763ffc0000b080001000101011100ffc40014000100000000000000000000000000000001ffc40014100100000000000000000000000000000000ffda0008010100003f001fffd9'), (3, X'00');
INSERT INTO CDN.DaneBinarne SELECT 4, DAB_Wartosc FROM CDN.DaneBinarne WHERE DAB_DABID = 1;
