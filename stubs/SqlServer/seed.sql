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

-- issue 26: the accounting packages' addresses (BOEK-SET of company 1) point at the web services' stand-in on its
-- default port (stubs/start: PRIVONIX_WEBPORT 18090). Empty would mean each package's fixed address.
INSERT INTO taltenix.settings (setting_key, setting_value) VALUES
 ('PrivoNix\Boekhouding\1\exact.basisurl', 'http://127.0.0.1:18090/exact'),
 ('PrivoNix\Boekhouding\1\billit.url', 'http://127.0.0.1:18090/billit'),
 ('PrivoNix\Boekhouding\1\octopus.url', 'http://127.0.0.1:18090/octopus/'),
 ('PrivoNix\Boekhouding\1\yuki.url', 'http://127.0.0.1:18090/yuki/');
