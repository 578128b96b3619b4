-- SQL Server stand-in (not SQL Server): the rows a first start needs, loaded after schema.sql.
-- No licence data: the module string stays empty and taltenix_sys.module stays empty.

-- The system database's [system] row.
INSERT INTO taltenix_sys."system" (modules, license_name) VALUES ('', '');

-- The company database's [system] row (a demo company).
INSERT INTO taltenix."system" (name, country) VALUES ('Demobedrijf', 1);

-- One active sign-in user. Password "admin", stored as the program encodes it:
-- TaltenixWachtwoord.Versleuteld("admin")
INSERT INTO taltenix_sys."user" (id, login, name, password, administrator, fl_active, "language", "group")
VALUES (1, 'admin', 'Beheerder', '(9,', 1, 1, 1, 0);
