-- Stand-in for the ERP's SQL Server database: schema cdn with only the tables and columns that
-- JK_XML2IaI reads, and the SQL Server objects it uses that PostgreSQL lacks. Run as a superuser
-- in the database of role optima (stubs/baza.sh).
CREATE CAST (timestamp AS varchar) WITH INOUT AS IMPLICIT;
SET ROLE optima;
CREATE SCHEMA cdn;
CREATE SCHEMA dbo;
CREATE SCHEMA sys;
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql AS 'SELECT coalesce($1, $2)';
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp';
CREATE FUNCTION object_id(text) RETURNS int LANGUAGE sql AS 'SELECT to_regproc(lower($1))::oid::int';
CREATE VIEW sys.objects AS SELECT p.oid::int AS object_id, p.proname::text AS name FROM pg_proc p;

CREATE TABLE cdn.Producenci (Prd_PrdId int PRIMARY KEY, Prd_Nazwa varchar(100));
CREATE TABLE cdn.TwrGrupy (TwG_TwGID int PRIMARY KEY, TwG_GIDTyp int, TwG_GrOTyp int, TwG_GIDNumer int);
CREATE TABLE cdn.TwrGrupyJezykObcy (TwGJ_TwGID int, TwGJ_Nazwa varchar(100));
CREATE TABLE cdn.Towary (Twr_TwrId int PRIMARY KEY, Twr_Kod varchar(50), Twr_NieAktywny int DEFAULT 0, Twr_PrdID int,
  Twr_Stawka numeric(5,2), Twr_WagaKG numeric(11,4), Twr_Opis text, Twr_Ean varchar(40), Twr_JM varchar(20));
CREATE TABLE cdn.TwrJezykObcy (TwrJ_TwrID int, TwrJ_eSklepID int, TwrJ_JezykID int, TwrJ_NazwaHTML text, TwrJ_OpisHTML text);
CREATE TABLE cdn.TwrESklep (Twes_TwrID int, Twes_TwGGIDNumer int, Twes_Udostepnij int, Twes_ESklepDostepnosc int);
CREATE TABLE cdn.TwrCeny (TwC_TwrID int, TwC_TwCNumer int, TwC_Wartosc numeric(15,2));
CREATE TABLE cdn.Magazyny (Mag_MagId int PRIMARY KEY, Mag_Symbol varchar(20));
CREATE TABLE cdn.TwrIlosci (TwI_TwrId int, TwI_MagId int, TwI_Data timestamp, TwI_Ilosc numeric(15,4),
  TwI_Rezerwacje numeric(15,4) DEFAULT 0, TwI_Braki numeric(15,4) DEFAULT 0, TwI_Zamowienia numeric(15,4) DEFAULT 0);
CREATE TABLE cdn.DaneBinarne (DAB_DABID int PRIMARY KEY, DAB_NazwaPliku varchar(255), DAB_Wartosc bytea);
CREATE TABLE cdn.TwrAtrybuty (TwA_TwrId int, TwA_DABID int);

INSERT INTO cdn.Producenci VALUES (1, 'Kowalski & "Syn"');
INSERT INTO cdn.TwrGrupy VALUES (10, -16, -16, 100);
INSERT INTO cdn.TwrGrupyJezykObcy VALUES (10, 'Narzędzia');
INSERT INTO cdn.Towary VALUES
  (1, 'MLOTEK', 0, 1, 23, 1.5, 'Młotek stalowy', '5900000000011', 'szt'),
  (2, 'KLUCZ', 0, 1, 23, NULL, 'Klucz płaski 10', '5900000000028', 'szt'),
  (3, 'PILA', 1, 1, 8, 2, 'Piła (nieaktywna)', '5900000000035', 'szt');
INSERT INTO cdn.TwrJezykObcy VALUES
  (1, 1, 1, 'Młotek <b>stalowy</b>', '<p>Młotek do prac domowych</p>'),
  (2, 1, 1, 'Klucz płaski', '<p>Klucz 10 mm</p>'),
  (3, 1, 1, 'Piła', '<p>Piła ręczna</p>');
INSERT INTO cdn.TwrESklep VALUES (1, 100, 1, 1), (2, 100, 1, 2), (3, 100, 1, 1);
INSERT INTO cdn.TwrCeny VALUES (1, 1, 100.00), (1, 5, 123.00), (2, 1, 40.00), (2, 5, 49.20), (3, 1, 10.00), (3, 5, 10.80);
INSERT INTO cdn.Magazyny VALUES (1, 'MAG'), (2, 'SKLEP');
INSERT INTO cdn.TwrIlosci VALUES
  (1, 1, '2020-01-01', 5, 0, 0, 0), (1, 1, '2024-06-01', 8, 1, 0, 0), (1, 1, '2099-01-01', 99, 0, 0, 0), (1, 2, '2024-06-01', 3, 0, 0, 0);
INSERT INTO cdn.DaneBinarne VALUES (1, 'mlotek.jpg',
  '\x89504e470d0a1a0a0000000d49484452000000040000000308020000003b963991000000104944415478da6338a0a000470c383900f1a70c0149e276270000000049454e44ae426082');
INSERT INTO cdn.TwrAtrybuty VALUES (1, 1);
