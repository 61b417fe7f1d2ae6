-- Stand-in for SQL Server (not the real server): schema of the configuration catalog (the ERP's tables
-- that the service reads). JK_Session and JK_Cron are not here: the service creates them itself.
CREATE TABLE CDN.Konfig (Kon_KonId INT IDENTITY PRIMARY KEY, Kon_Numer INT NOT NULL, Kon_Wartosc NVARCHAR(1024), Kon_Opis NVARCHAR(255))
CREATE TABLE CDN.KRST (KRS_KrsId INT IDENTITY PRIMARY KEY, KRS_Symbol NVARCHAR(20), KRS_Opis NVARCHAR(255), KRS_Grupa INT)
-- Ope_Haslo (plain text) is the stand-in's own column: the ERP keeps passwords its own way.
CREATE TABLE CDN.Operatorzy (Ope_OpeID INT IDENTITY PRIMARY KEY, Ope_Kod NVARCHAR(20) NOT NULL, Ope_Nazwisko NVARCHAR(50), Ope_Opis NVARCHAR(255), Ope_Haslo NVARCHAR(50),
  Ope_Nieaktywny SMALLINT NOT NULL DEFAULT 0, Ope_Administrator SMALLINT DEFAULT 0, Ope_KopiaBezpieczenstwa SMALLINT DEFAULT 0, Ope_PelneMenu SMALLINT DEFAULT 0,
  Ope_TylkoStartowa SMALLINT DEFAULT 0, Ope_BazStartowaID INT)
CREATE TABLE CDN.Bazy (Baz_BazID INT IDENTITY PRIMARY KEY, Baz_Nazwa NVARCHAR(50) NOT NULL, Baz_NazwaBazy NVARCHAR(128), Baz_Nieaktywna SMALLINT DEFAULT 0)
CREATE TABLE CDN.Wydruki (Wdr_ID INT IDENTITY PRIMARY KEY, Wdr_Nazwa NVARCHAR(255), Wdr_Standardowy SMALLINT DEFAULT 0, Wdr_Rodzaj INT)
CREATE TABLE CDN.WdrZestawy (WdZ_ID INT IDENTITY PRIMARY KEY, WdZ_Nazwa NVARCHAR(255), WdZ_Standardowy SMALLINT DEFAULT 0)
CREATE TABLE CDN.WdrPodlaczeniaWydrukow (WdPW_ID INT IDENTITY PRIMARY KEY, WdPW_WdrID INT, WdPW_Standardowy SMALLINT DEFAULT 0, WdPW_WdZID INT)
CREATE TABLE CDN.WdrPodlaczeniaZestawow (WdPZ_ID INT IDENTITY PRIMARY KEY, WdPZ_WdZID INT, WdPZ_ProcID INT, WdPZ_KontID INT, WdPZ_Lp INT)
