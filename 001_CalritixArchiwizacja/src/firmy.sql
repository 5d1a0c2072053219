-- Table firmy of the common database (default name CalritixCommon): one row for each company,
-- with the names of its databases. An empty or NULL database name means the company has none.
CREATE TABLE firmy (
    nazwa varchar(128) NOT NULL PRIMARY KEY,
    opis nvarchar(255) NULL,
    baza_firma varchar(128) NULL,
    baza_kadry varchar(128) NULL,
    baza_kpir varchar(128) NULL,
    baza_magazyn varchar(128) NULL,
    text ntext NULL
);
