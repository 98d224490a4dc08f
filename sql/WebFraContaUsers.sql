-- The users database, WebFraContaUsers.mdb: one row a user of the service.
-- Derechos holds the user's rights as app=value/app=value; contajunfor=* opens the ledger jobs.
-- BaseDeDatosConta is the user's ledger file, under the folder database beside the site.
CREATE TABLE Users (
    user TEXT PRIMARY KEY,
    psw TEXT NOT NULL,
    config TEXT,
    Derechos TEXT,
    BaseDeDatosConta TEXT,
    BaseDeDatosFra TEXT
);

-- A sample user, so that a new user can try the service.
INSERT INTO Users (user, psw, config, Derechos, BaseDeDatosConta, BaseDeDatosFra)
VALUES ('demo', 'demo', '', 'contajunfor=*', '\Solvavio\ContaCynebex.mdb', '\Solvavio\FraCynebex.mdb');
