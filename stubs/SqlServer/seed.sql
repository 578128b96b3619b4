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

-- The host's reference data that the program reads and none of its screens writes. Plainest form: only the
-- kinds and values the code reads. Descriptions: descr_l1 Dutch, l2 French, l3 English, l4 German (the document languages).

-- Code kinds (system database). Values of a kind are made in the Codes screen; only the kinds must exist.
INSERT INTO taltenix_sys.code_type (code, descr_l1, fl_updateable) VALUES
 (1, 'Eenheden', 1), (2, 'Munten', 1), (3, 'Artikeltypes', 1), (4, 'Talen', 1), (6, 'Landen', 1), (9, 'Landcodes (ISO)', 1),
 (14, 'Prijsbepaling', 1), (15, 'Mededelingen facturen', 1), (16, 'Verkooprekeningen', 1), (18, 'Lay-outtypes', 1),
 (19, 'Documenten', 1), (20, 'Meettypes', 1), (21, 'Status offertes', 1), (22, 'Status bestelbonnen', 1),
 (23, 'Betalingstermijnen', 1), (24, 'Dossiersoorten', 1), (29, 'Projectfasen', 1), (43, 'Transfertypes', 1),
 (45, 'Kortinggroepen', 1), (46, 'Status aanvragers', 1), (48, 'Contracttypes', 1), (50, 'Status projecten', 1),
 (51, 'Status orderbevestigingen', 1), (54, 'Status facturen', 1), (55, 'Status leveringsbonnen', 1),
 (56, 'Status verkoopoffertes', 1), (57, 'Status werkbonnen', 1), (58, 'Status werkbonnen (relatiedocumenten)', 1),
 (59, 'Status onderhoud', 1), (60, 'Status dossiers', 1), (61, 'Facturatiebedrijven', 1), (66, 'Aankooprekeningen', 1),
 (67, 'Status aankoopfacturen', 1), (69, 'Btw-vakken', 1), (74, 'Ventilatiecodes', 1), (78, 'Routes', 1),
 (81, 'Betaalwijzen', 1), (82, 'Status aankoopfacturen (lijstacties)', 1), (84, 'Herkomsten dossiers', 1),
 (90, 'Dagboeken aankoop', 1), (95, 'Mededelingen leveringsbonnen', 1), (96, 'Mededelingen verkoopoffertes', 1);

-- Values with a fixed meaning in the code (host data): currency 1, the article types (BeheerDefinities.TypeNaam), the
-- document languages, the own country (the [system] row's 1), the price types (Prijsregels), layout type 1 (Crystal), the
-- documents that print through Crystal (value = report number) and the payment terms (FactuurRegels.Vervaldag).
INSERT INTO taltenix_sys.code (code, value, descr_l1, descr_l2, descr_l3, descr_l4) VALUES
 (2, 1, 'EUR', 'EUR', 'EUR', 'EUR'),
 (3, 1, 'Materiaal', 'Matériel', 'Material', 'Material'), (3, 2, 'Arbeid', 'Main-d''oeuvre', 'Labour', 'Arbeit'),
 (3, 3, 'Materieel', 'Équipement', 'Equipment', 'Geräte'), (3, 4, 'Onderaanneming', 'Sous-traitance', 'Subcontracting', 'Unterauftrag'),
 (3, 5, 'Element', 'Élément', 'Element', 'Element'),
 (4, 1, 'Nederlands', 'Néerlandais', 'Dutch', 'Niederländisch'), (4, 2, 'Frans', 'Français', 'French', 'Französisch'),
 (4, 3, 'Engels', 'Anglais', 'English', 'Englisch'), (4, 4, 'Duits', 'Allemand', 'German', 'Deutsch'),
 (6, 1, 'België', 'Belgique', 'Belgium', 'Belgien'), (9, 1, 'BE', 'BE', 'BE', 'BE'),
 (14, 1, 'Catalogusprijs', 'Prix catalogue', 'Catalogue price', 'Katalogpreis'),
 (14, 2, 'Verkoopprijs 1', 'Prix de vente 1', 'Sales price 1', 'Verkaufspreis 1'),
 (14, 3, 'Verkoopprijs 2', 'Prix de vente 2', 'Sales price 2', 'Verkaufspreis 2'),
 (14, 4, 'Verkoopprijs 3', 'Prix de vente 3', 'Sales price 3', 'Verkaufspreis 3'),
 (18, 1, 'Crystal Reports', 'Crystal Reports', 'Crystal Reports', 'Crystal Reports'),
 (19, 1, 'Factuur', 'Facture', 'Invoice', 'Rechnung'), (19, 5, 'Offerte (calculatie)', 'Offre (calcul)', 'Quote (estimate)', 'Angebot (Kalkulation)'),
 (19, 7, 'Leveringsbon', 'Bon de livraison', 'Delivery note', 'Lieferschein'), (19, 8, 'Bestelbon', 'Bon de commande', 'Purchase order', 'Bestellung'),
 (19, 9, 'Orderbevestiging', 'Confirmation de commande', 'Order confirmation', 'Auftragsbestätigung'),
 (19, 15, 'Prijsaanvraag', 'Demande de prix', 'Price request', 'Preisanfrage'),
 (19, 26, 'Vorderingsstaat', 'État d''avancement', 'Progress claim', 'Abschlagsrechnung'),
 (19, 28, 'Voorblad vorderingsstaat', 'Page de garde état d''avancement', 'Progress claim cover', 'Deckblatt Abschlagsrechnung'),
 (19, 29, 'Totaaloverzicht vorderingsstaat', 'Récapitulatif état d''avancement', 'Progress claim totals', 'Übersicht Abschlagsrechnung'),
 (19, 31, 'Totaaloverzicht alle vorderingen', 'Récapitulatif de tous les états', 'All progress claims totals', 'Übersicht aller Abschlagsrechnungen'),
 (19, 39, 'Vorderingsstaat met leveringen', 'État d''avancement avec livraisons', 'Progress claim with deliveries', 'Abschlagsrechnung mit Lieferungen'),
 (19, 40, 'Verletstaat', 'État des intempéries', 'Weather delay statement', 'Ausfalltage'),
 (19, 42, 'Schuldvordering', 'Déclaration de créance', 'Statement of claim', 'Forderung'),
 (19, 72, 'Totaaloverzicht alle vorderingen (niet herzien)', 'Récapitulatif de tous les états (non révisés)', 'All progress claims totals (not revised)', 'Übersicht aller Abschlagsrechnungen (nicht revidiert)'),
 (19, 76, 'Totaaloverzicht vorderingsstaat (formule 2)', 'Récapitulatif état d''avancement (formule 2)', 'Progress claim totals (formula 2)', 'Übersicht Abschlagsrechnung (Formel 2)'),
 (19, 77, 'Totaaloverzicht vorderingsstaat (formule 3)', 'Récapitulatif état d''avancement (formule 3)', 'Progress claim totals (formula 3)', 'Übersicht Abschlagsrechnung (Formel 3)'),
 (19, 78, 'Totaaloverzicht vorderingsstaat (formule 1)', 'Récapitulatif état d''avancement (formule 1)', 'Progress claim totals (formula 1)', 'Übersicht Abschlagsrechnung (Formel 1)'),
 (19, 98, 'Totaaloverzicht vorderingsstaat (formule 4)', 'Récapitulatif état d''avancement (formule 4)', 'Progress claim totals (formula 4)', 'Übersicht Abschlagsrechnung (Formel 4)'),
 (19, 141, 'Totaaloverzicht vorderingsstaat (formule 5)', 'Récapitulatif état d''avancement (formule 5)', 'Progress claim totals (formula 5)', 'Übersicht Abschlagsrechnung (Formel 5)'),
 (19, 162, 'Totaaloverzicht vorderingsstaat (formule 6)', 'Récapitulatif état d''avancement (formule 6)', 'Progress claim totals (formula 6)', 'Übersicht Abschlagsrechnung (Formel 6)'),
 (19, 34, 'Verkoopofferte', 'Offre de vente', 'Sales quote', 'Verkaufsangebot'),
 (19, 67, 'Werkbon', 'Bon de travail', 'Work order', 'Arbeitsschein'),
 (23, 1, 'Contant', 'Comptant', 'Cash', 'Bar'), (23, 2, '7 dagen', '7 jours', '7 days', '7 Tage'),
 (23, 3, '14 dagen', '14 jours', '14 days', '14 Tage'), (23, 4, '30 dagen', '30 jours', '30 days', '30 Tage'),
 (23, 5, 'Einde volgende maand', 'Fin du mois suivant', 'End of next month', 'Ende nächsten Monats'),
 (23, 6, '60 dagen', '60 jours', '60 days', '60 Tage'),
 (23, 7, 'Einde maand + 2 maanden', 'Fin de mois + 2 mois', 'End of month + 2 months', 'Monatsende + 2 Monate'),
 (23, 8, '90 dagen', '90 jours', '90 days', '90 Tage'),
 (23, 9, 'Einde maand + 3 maanden', 'Fin de mois + 3 mois', 'End of month + 3 months', 'Monatsende + 3 Monate'),
 (23, 10, '45 dagen', '45 jours', '45 days', '45 Tage'), (23, 12, '15 dagen', '15 jours', '15 days', '15 Tage'),
 (23, 13, '50 dagen', '50 jours', '50 days', '50 Tage'),
 (23, 14, '45 dagen einde maand', '45 jours fin de mois', '45 days end of month', '45 Tage Monatsende'),
 (23, 15, '75 dagen', '75 jours', '75 days', '75 Tage'),
 (23, 16, '75 dagen einde maand', '75 jours fin de mois', '75 days end of month', '75 Tage Monatsende'),
 (23, 17, '120 dagen', '120 jours', '120 days', '120 Tage'),
 (23, 18, '120 dagen einde maand', '120 jours fin de mois', '120 days end of month', '120 Tage Monatsende'),
 (23, 19, '15 dagen einde maand', '15 jours fin de mois', '15 days end of month', '15 Tage Monatsende'),
 (23, 21, 'Bij ontvangst', 'À réception', 'On receipt', 'Bei Erhalt'), (23, 22, '10 dagen', '10 jours', '10 days', '10 Tage'),
 (23, 23, '25 dagen', '25 jours', '25 days', '25 Tage'), (23, 24, '8 dagen', '8 jours', '8 days', '8 Tage');

-- VAT types (nothing inserts into vat_type).
INSERT INTO taltenix_sys.vat_type (id, descr_l1, descr_l2, descr_l3, descr_l4) VALUES
 (1, 'Particulier', 'Particulier', 'Private person', 'Privatperson'), (2, 'Normaal', 'Normal', 'Normal', 'Normal'),
 (3, 'Medecontractant', 'Cocontractant', 'Reverse charge', 'Reverse Charge'),
 (4, 'Intracommunautair', 'Intracommunautaire', 'Intra-community', 'Innergemeinschaftlich');

-- VAT codes (rates, Belgium) as the program's code numbers them: 1 = 0 %, 2 = 6 %, 4 = 12 %, 5 = 21 % (the accounting
-- connectors' mappings, a maintenance contract's default 5). A rate made on screen takes the next number.
INSERT INTO taltenix_sys.vat_code (id, country, percentage, date_valid_from, date_valid_until) VALUES
 (1, 1, 0, '2000-01-01', '9999-12-31'), (2, 1, 6, '2000-01-01', '9999-12-31'), (4, 1, 12, '2000-01-01', '9999-12-31'),
 (5, 1, 21, '2000-01-01', '9999-12-31');

-- The company list of the system database (first-run setup): the demo company in database DEMO.
INSERT INTO taltenix_sys.company (company, database, descr, archive) VALUES ('DEMO', 'DEMO', 'Demobedrijf', 0);

-- The host's menus that the rights grid, the modules and the Kasboek (98) read; no module (mod_id), as there is no
-- licence data.
INSERT INTO taltenix_sys.menu (id, descr_l1, hide) VALUES
 (2, 'Arbeid', 0), (3, 'Materiaal', 0), (4, 'Onderaanneming', 0), (5, 'Materieel', 0), (6, 'Elementen', 0),
 (7, 'Catalogus', 0), (8, 'Groepen', 0), (11, 'Relaties', 0), (14, 'Facturen', 0), (19, 'Bedrijfsinstellingen', 0),
 (20, 'Codes', 0), (23, 'Gebruikers', 0), (32, 'Offertes', 0), (34, 'Leveringsbonnen', 0), (35, 'Bestelbonnen', 0),
 (36, 'Orderbevestigingen', 0), (38, 'Projecten', 0), (42, 'Personeel', 0), (46, 'Uren en planning', 0),
 (51, 'Verkoopoffertes', 0), (54, 'Voorraad', 0), (61, 'Voorraadbeheer', 0), (69, 'Dossiers', 0), (71, 'Werkbonnen', 0),
 (74, 'Onderhoud', 0), (79, 'Aankoopfacturen', 0), (89, 'Werkvoorbereidingen', 0), (93, 'Taken', 0), (98, 'Kasboek', 0);

-- Wage codes (labour types): 1 the work code, 5 public holiday, 11 leave, 12 sickness (VerwerkRegels); factors in %.
INSERT INTO taltenix_sys.labor_type (id, descr_l1, factor_costprice, factor_salesprice) VALUES
 (1, 'Normale uren', 0, 0), (2, 'Overuren 50%', 50, 50), (3, 'Overuren 100%', 100, 100),
 (5, 'Feestdag', 0, -100), (11, 'Verlof', 0, -100), (12, 'Ziekte', 0, -100);

-- A few postcodes (postcode to municipality lookup), country = the code 9 ISO code.
INSERT INTO taltenix_sys.zipcode (country, zipcode, city) VALUES
 ('BE', '1000', 'Brussel'), ('BE', '2000', 'Antwerpen'), ('BE', '3000', 'Leuven'), ('BE', '8000', 'Brugge'),
 ('BE', '9000', 'Gent'), ('BE', '3500', 'Hasselt');

-- The defaults a new relation or document reads from the system database's [system] row.
UPDATE taltenix_sys."system" SET country = 1, currency = 1, "language" = 1, vat_code = 5, vat_type = 1, payment_term = 4,
    payment_term_supplier = 6, price_type = 1;

-- The print layouts (Crystal): one row per document kind, language 1, type 1 (Crystal). The files are in
-- stubs/CrystalRuntime/Layouts, which stubs/start sets as LayoutMap (that setting replaces the path).
INSERT INTO taltenix.report (report, "language", "default", type, path, file, preview, number_of_copies) VALUES
 (1, 1, 1, 1, '', 'factuur.rpt', 0, 1), (5, 1, 1, 1, '', 'offerte.rpt', 0, 1), (7, 1, 1, 1, '', 'leveringsbon.rpt', 0, 1),
 (8, 1, 1, 1, '', 'bestelbon.rpt', 0, 1), (9, 1, 1, 1, '', 'orderbevestiging.rpt', 0, 1),
 (15, 1, 1, 1, '', 'prijsaanvraag.rpt', 0, 1), (26, 1, 1, 1, '', 'vorderingsstaat.rpt', 0, 1),
 (34, 1, 1, 1, '', 'verkoopofferte.rpt', 0, 1), (67, 1, 1, 1, '', 'werkbon.rpt', 0, 1),
 (28, 1, 1, 1, '', 'voorblad.rpt', 0, 1), (39, 1, 1, 1, '', 'vorderingsstaatlevering.rpt', 0, 1),
 (40, 1, 1, 1, '', 'verletstaat.rpt', 0, 1), (42, 1, 1, 1, '', 'schuldvordering.rpt', 0, 1),
 (29, 1, 1, 1, '', 'vorderingstotaal.rpt', 0, 1), (76, 1, 1, 1, '', 'vorderingstotaal.rpt', 0, 1),
 (77, 1, 1, 1, '', 'vorderingstotaal.rpt', 0, 1), (78, 1, 1, 1, '', 'vorderingstotaal.rpt', 0, 1),
 (98, 1, 1, 1, '', 'vorderingstotaal.rpt', 0, 1), (141, 1, 1, 1, '', 'vorderingstotaal.rpt', 0, 1),
 (162, 1, 1, 1, '', 'vorderingstotaal.rpt', 0, 1), (31, 1, 1, 1, '', 'vorderingstotaalalle.rpt', 0, 1),
 (72, 1, 1, 1, '', 'vorderingstotaalalle.rpt', 0, 1);

-- The TaltenixMobile sync tool's sign-in in this database (only ever read by the program; the host's
-- sync tool writes it), for the stand-in's company DEMO of stubs/Webdiensten/Data/klanten.csv
INSERT INTO taltenix.settings (setting_key, setting_value, ts_crea, user_crea)
VALUES ('PrivoNix.Uren.Synctool', '{"Bedrijf":"DEMO","Sleutel":"DEMO-7F3K-22QX","Gebruiker":"sync","Wachtwoord":"Sync!2026"}', now(), 'sync');

-- The accounting packages' addresses (BOEK-SET of company 1) point at the web services' stand-in on its
-- default port (stubs/start: PRIVONIX_WEBPORT 18090). Empty would mean each package's fixed address.
INSERT INTO taltenix.settings (setting_key, setting_value) VALUES
 ('PrivoNix\Boekhouding\1\exact.basisurl', 'http://127.0.0.1:18090/exact'),
 ('PrivoNix\Boekhouding\1\billit.url', 'http://127.0.0.1:18090/billit'),
 ('PrivoNix\Boekhouding\1\octopus.url', 'http://127.0.0.1:18090/octopus/'),
 ('PrivoNix\Boekhouding\1\yuki.url', 'http://127.0.0.1:18090/yuki/');

-- The KBO portal's and OpenRouteService's addresses, keys beside their login and key (company settings),
-- point at the web services' stand-in on its default port (stubs/start: PRIVONIX_WEBPORT 18090). Empty would mean
-- the fixed address.
INSERT INTO taltenix.settings (setting_key, setting_value) VALUES
 ('PrivoNix\Extensies\Kbo\Url', 'http://127.0.0.1:18090/kbo/kbo-open-data/'),
 ('PrivoNix\Extensies\Route\Url', 'http://127.0.0.1:18090/ors');
