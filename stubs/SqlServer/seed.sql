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

-- issue 29: the TaltenixMobile sync tool's sign-in in this database (only ever read by the program; the host's
-- sync tool writes it), for the stand-in's company DEMO of stubs/Webdiensten/Data/klanten.csv
INSERT INTO taltenix.settings (setting_key, setting_value, ts_crea, user_crea)
VALUES ('PrivoNix.Uren.Synctool', '{"Bedrijf":"DEMO","Sleutel":"DEMO-7F3K-22QX","Gebruiker":"sync","Wachtwoord":"Sync!2026"}', now(), 'sync');
