-- A user's ledger database: companies and fiscal years, subaccounts and the journal.
-- Fecha is text, yyyyMMdd. Amounts are DOUBLE; VAT rates REAL (read back as Single).
CREATE TABLE Empresas (
    Empresa INTEGER PRIMARY KEY,
    Nombre TEXT,
    EjerCerrado BOOLEAN NOT NULL DEFAULT 0,
    CIF TEXT,
    Domicilio TEXT,
    Poblacion TEXT,
    Provincia TEXT,
    CodPostal TEXT,
    Telefono TEXT,
    Fax TEXT,
    Moneda TEXT,
    ValorEnPesetas DOUBLE NOT NULL DEFAULT 0,
    AnyEjercicio INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE Subcuentas (
    Subcuenta INTEGER PRIMARY KEY,
    Titulo TEXT,
    Domicilio TEXT,
    Poblacion TEXT,
    CodPostal TEXT,
    Provincia TEXT,
    Nif TEXT,
    Documento TEXT,
    Regularizar TEXT,
    ReperSoportado TEXT
);

CREATE TABLE Diario (
    Partida INTEGER PRIMARY KEY AUTOINCREMENT,
    Empresa INTEGER NOT NULL,
    Asiento INTEGER NOT NULL,
    Fecha TEXT NOT NULL,
    Subcuenta INTEGER NOT NULL,
    Contrapartida TEXT,
    Factura INTEGER,
    BaseIva DOUBLE,
    TipoIva REAL,
    TipoRecEq REAL,
    Debe DOUBLE,
    Concepto TEXT,
    Haber DOUBLE,
    AsientoOriginal INTEGER,
    Campos12a26 TEXT,
    Campos31a32 TEXT,
    Documento INTEGER
);
CREATE INDEX DiarioEmpresaAsiento ON Diario (Empresa, Asiento);

-- The sample user's company, fiscal year 2026.
INSERT INTO Empresas (Empresa, Nombre, EjerCerrado, CIF, Domicilio, Poblacion, Provincia, CodPostal, Telefono, Fax, Moneda, ValorEnPesetas, AnyEjercicio)
VALUES (1, 'Empresa de ejemplo', 0, 'B00000000', 'Calle Mayor 1', 'Valencia', 'Valencia', '46001', '', '', 'Euros', 166.386, 2026);
