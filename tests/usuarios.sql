-- The tests' own users, beside the sample user: one without the ledger's right, and one whose
-- ledger (made from the same script) has no subaccounts.
INSERT INTO Users (user, psw, config, Derechos, BaseDeDatosConta, BaseDeDatosFra)
VALUES ('sinderecho', 'sinderecho', '', 'frajunfor=*/contajunfor=no', '\Solvavio\ContaCynebex.mdb', ''),
       ('vacio', 'vacio', 'idioma=es', 'contajunfor=*', '\Solvavio\Vacia.mdb', '');
