-- Plain stand-in of the ERP host's company database: the tables that the host's COM objects (the
-- stand-in in this folder) and the program use, and the host's standard rows.
CREATE SCHEMA cdn;

CREATE TABLE cdn.DefAtrybuty (DeA_DeAId serial PRIMARY KEY, DeA_Kod text NOT NULL UNIQUE);

CREATE TABLE cdn.Kontrahenci (
    Knt_KntId serial PRIMARY KEY, Knt_Kod text NOT NULL UNIQUE, Knt_Nip text, Knt_NipKraj text,
    Knt_Nazwa1 text, Knt_Nazwa2 text, Knt_Nazwa3 text, Knt_Ulica text, Knt_KodPocztowy text,
    Knt_Miasto text, Knt_Kraj text, Knt_KrajISO text, Knt_Export int NOT NULL DEFAULT 0,
    Knt_Finalny int NOT NULL DEFAULT 0);

CREATE TABLE cdn.WalNazwy (WNa_WNaId serial PRIMARY KEY, WNa_Symbol text NOT NULL UNIQUE, WNa_Nazwa text);

CREATE TABLE cdn.FormyPlatnosci (FPl_FPlId serial PRIMARY KEY, FPl_Nazwa text NOT NULL UNIQUE);

CREATE TABLE cdn.VatNag (
    VaN_VaNId serial PRIMARY KEY, VaN_Typ int NOT NULL, VaN_Rejestr text NOT NULL,
    VaN_Dokument text NOT NULL, VaN_DataZap date, VaN_DataOpe date, VaN_DataWys date,
    VaN_PodId int REFERENCES cdn.Kontrahenci, VaN_PodNazwa text, VaN_PodNipKraj text, VaN_PodNip text,
    VaN_PodUlica text, VaN_PodKodPocztowy text, VaN_PodMiasto text, VaN_PodKraj text,
    VaN_FPlId int REFERENCES cdn.FormyPlatnosci, VaN_Waluta text NOT NULL DEFAULT 'PLN',
    VaN_Korekta int NOT NULL DEFAULT 0, VaN_Export int NOT NULL DEFAULT 0, VaN_KodKrajuOSS text,
    VaN_RazemNetto numeric(15,2) NOT NULL DEFAULT 0, VaN_RazemVAT numeric(15,2) NOT NULL DEFAULT 0);

CREATE TABLE cdn.VatTab (
    VaT_VaTId serial PRIMARY KEY, VaT_VaNId int NOT NULL REFERENCES cdn.VatNag ON DELETE CASCADE,
    VaT_Flaga int NOT NULL, VaT_Stawka numeric(5,2) NOT NULL, VaT_Netto numeric(15,2) NOT NULL,
    VaT_VAT numeric(15,2) NOT NULL);

CREATE TABLE cdn.DokAtrybuty (
    DAt_DAtId serial PRIMARY KEY, DAt_VaNId int NOT NULL REFERENCES cdn.VatNag ON DELETE CASCADE,
    DAt_DeAId int NOT NULL REFERENCES cdn.DefAtrybuty, DAt_WartoscTxt text);

INSERT INTO cdn.Kontrahenci (Knt_Kod, Knt_Nazwa1, Knt_Finalny) VALUES ('!NIEOKREŚLONY!', 'Nieokreślony', 1);
INSERT INTO cdn.FormyPlatnosci (FPl_Nazwa) VALUES ('gotówka'), ('przelew');
INSERT INTO cdn.WalNazwy (WNa_Symbol, WNa_Nazwa) VALUES ('PLN', 'złoty polski'), ('EUR', 'euro'),
    ('USD', 'dolar amerykański'), ('GBP', 'funt brytyjski'), ('CHF', 'frank szwajcarski');
