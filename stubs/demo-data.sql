-- Demo data for the SQL Server stand-in (T-SQL, run by stubs/SqlServer/start.sh after db/schema.sql): an ACL tree,
-- user 1 (DE), captions, options, lookups, six timber lists with lots, piles and stems, and one document of each type.
INSERT INTO ACL (ID, LANG, ID_ACL_0, ID_ACL_1, ID_ACL_2, ID_ACL_3, ID_ACL_4) VALUES
(1, N'Forstbetrieb Demo', 1, NULL, NULL, NULL, NULL),
(2, N'Revier Nord', 1, 2, NULL, NULL, NULL),
(3, N'Revier Süd', 1, 3, NULL, NULL, NULL),
(4, N'Revier Nord Bezirk A', 1, 2, 4, NULL, NULL),
(5, N'Fremdbetrieb', 5, NULL, NULL, NULL, NULL)
GO
INSERT INTO USERS (ID, LANGUAGE) VALUES
(1, N'DE')
GO
INSERT INTO STRINGS (ID, ID_T_STRINGS_TYP, string_fix_DE, string_cust_DE, string_cust_LV_DE) VALUES
(6, 1, N'Org.-Einheit', NULL, NULL),
(9, 1, N'Datei', NULL, NULL),
(12, 1, N'Beenden', N'Schließen', NULL),
(100, 1, N'E-Mail Waldbesitzer', NULL, NULL),
(159, 1, N'Excel-Export', NULL, NULL),
(204, 1, N'Fehler beim', NULL, NULL),
(205, 1, N'(Makro)', NULL, NULL),
(207, 1, N'Einstellungen', NULL, NULL),
(331, 1, N'Forstwirtschaftsjahr', NULL, NULL),
(335, 1, N'Gesamtliste', NULL, NULL),
(337, 1, N'E-Mail-Versand', NULL, NULL),
(339, 1, N'Waldort', NULL, NULL),
(344, 1, N'Einzelstämme', NULL, NULL),
(418, 1, N'Von', NULL, NULL),
(420, 1, N'Drucken', N'Excel', N'Ausdruck'),
(431, 1, N'Listenart', NULL, NULL),
(432, 1, N'Liste', NULL, NULL),
(433, 1, N'DÜ-Datum', NULL, NULL),
(434, 1, N'Listendatum', NULL, NULL),
(435, 1, N'Bemerkung intern', NULL, NULL),
(447, 1, N'Zugangsart', NULL, NULL),
(451, 1, N'Lieferart Verkauf', NULL, NULL),
(455, 1, N'Lieferart Einkauf', NULL, NULL),
(459, 1, N'Einschlagsart', NULL, NULL),
(463, 1, N'Rückeart', NULL, NULL),
(467, 1, N'Abfuhr', NULL, NULL),
(471, 1, N'Projekt', NULL, NULL),
(475, 1, N'Objekt', NULL, NULL),
(479, 1, N'Abfuhrstatus', NULL, NULL),
(483, 1, N'Erfassungsart', NULL, NULL),
(487, 1, N'Holzart', NULL, NULL),
(489, 1, N'HA', NULL, NULL),
(490, 1, N'Holzart', NULL, NULL),
(491, 1, N'Sorte', NULL, NULL),
(493, 1, N'HS', NULL, NULL),
(494, 1, N'Holzsorte', NULL, NULL),
(495, 1, N'GKL', NULL, NULL),
(499, 1, N'StKl', NULL, NULL),
(515, 1, N'Rinde', NULL, NULL),
(519, 1, N'Waldbesitzer', NULL, NULL),
(521, 1, N'Lagerort', NULL, NULL),
(522, 1, N'Zusatzfeld 1', NULL, NULL),
(523, 1, N'Zusatzfeld 2', NULL, NULL),
(524, 1, N'Zusatzfeld 3', NULL, NULL),
(525, 1, N'Zusatzfeld 4', NULL, NULL),
(526, 1, N'Zusatzfeld 5', NULL, NULL),
(527, 1, N'Freies Datum 1', NULL, NULL),
(528, 1, N'Freies Datum 2', NULL, NULL),
(529, 1, N'Freies Datum 3', NULL, NULL),
(530, 1, N'Freies Datum 4', NULL, NULL),
(531, 1, N'Freies Datum 5', NULL, NULL),
(532, 1, N'Freitext 1', NULL, NULL),
(533, 1, N'Freitext 2', NULL, NULL),
(534, 1, N'Freitext 3', NULL, NULL),
(535, 1, N'Freitext 4', NULL, NULL),
(536, 1, N'Freitext 5', NULL, NULL),
(537, 1, N'Freie Zahl 1', NULL, NULL),
(538, 1, N'Freie Zahl 2', NULL, NULL),
(539, 1, N'Freie Zahl 3', NULL, NULL),
(540, 1, N'Freie Zahl 4', NULL, NULL),
(541, 1, N'Freie Zahl 5', NULL, NULL),
(566, 1, N'Los', NULL, NULL),
(567, 1, N'Polter', NULL, NULL),
(568, 1, N'Stamm-Nr.', NULL, NULL),
(569, 1, N'Rindenabzug', NULL, NULL),
(571, 1, N'Länge', NULL, NULL),
(572, 1, N'DM', NULL, NULL),
(573, 1, N'Stück', NULL, NULL),
(574, 1, N'Faktor', NULL, NULL),
(575, 1, N'Mittlere Menge', NULL, NULL),
(576, 1, N'Festmeter', NULL, NULL),
(602, 1, N'Vertrag', NULL, NULL),
(655, 1, N'Pfad', NULL, NULL),
(723, 1, N'Einheit', NULL, NULL),
(733, 1, N'Einzeln', NULL, NULL),
(752, 1, N'Sortiert nach', NULL, NULL),
(786, 1, N'Menge', NULL, NULL),
(813, 1, N'Bis', NULL, NULL),
(814, 1, N'Speichern der', NULL, NULL),
(898, 1, N'Keine Listen gefunden', NULL, NULL),
(910, 1, N'Rm', NULL, NULL),
(911, 1, N'Schüttraummeter', NULL, NULL),
(912, 1, N'Atro', NULL, NULL),
(913, 1, N'Lutro', NULL, NULL),
(949, 1, N'Anzahl:', NULL, NULL),
(950, 1, N'Waldort', NULL, NULL),
(1040, 1, N'Mantelvermessung', NULL, NULL),
(1041, 1, N'Stk', NULL, NULL),
(1042, 1, N'Fm', NULL, NULL),
(1110, 1, N'Vorlage', NULL, NULL),
(1224, 1, N'Bereit', NULL, NULL),
(1324, 1, N'Korrektur', NULL, NULL),
(1373, 1, N'Losdatum', NULL, NULL),
(1375, 1, N'Lagerplatz', NULL, NULL),
(1436, 1, N'Holzliste', NULL, NULL),
(1465, 1, N'Eingabe', NULL, NULL),
(1762, 1, N'Anteil', NULL, NULL),
(1801, 1, N'(Einzelstämme)', NULL, NULL),
(1802, 1, N'Verdichtet', NULL, NULL),
(1842, 1, N'Bereitstellung', NULL, NULL),
(1955, 1, N'wird bearbeitet', NULL, NULL),
(1976, 1, N'Mittendurchmesser', NULL, NULL),
(2006, 1, N'Kopf', NULL, NULL),
(2009, 1, N'Nicht gefunden:', NULL, NULL),
(2077, 1, N'Wegezustand', NULL, NULL),
(2102, 1, N'Holzschutz', NULL, NULL),
(2105, 1, N'Durchschnittskubatur', NULL, NULL),
(2106, 1, N'Fm', NULL, NULL),
(2181, 1, N'Abfrachtungsort', NULL, NULL),
(2215, 1, N'Belegnummer', NULL, NULL),
(2233, 1, N'Gesamt', NULL, NULL),
(2255, 1, N'Bemerkung', NULL, NULL),
(2257, 1, N'Stammbemerkung', NULL, NULL),
(2258, 1, N'Polterbemerkung', NULL, NULL),
(2259, 1, N'NL-Polter-ID', NULL, NULL),
(2623, 1, N'Lose/Polter', NULL, NULL),
(2747, 1, N'Fehler in der', NULL, NULL),
(2767, 1, N'Mittlere Länge', NULL, NULL),
(2821, 1, N'Gesamtverdichtung', NULL, NULL),
(2927, 1, N'Los', NULL, NULL),
(3394, 1, N'E-Mail senden', NULL, NULL),
(3503, 1, N'Excel-Vorlage', NULL, NULL),
(3910, 1, N'Fertig', NULL, NULL)
GO
INSERT INTO OPTIONEN (PROPERTY_NAME, TEXT_VALUE) VALUES
(N'PFAD_TEMPLATES', N'C:\HolzlisteNG\templates'),
(N'DOK_IN_FILESYSTEM_RECH', N'')
GO
INSERT INTO T_HABART (ID, KURZ, LANG, UNZULASSIG, LDNR) VALUES
(1, N'VK', N'Verkauf', 0, 1), (2, N'EK', N'Einkauf', 0, 2), (3, N'SW', N'Selbstwerbung', 0, 3), (4, N'ST', N'Storniert', 1, 4)
GO
INSERT INTO T_ERFASSUNGSART (ID, TYP, LANG, LDNR, EINZELSTAMM_CALC) VALUES
(1, N'EINZEL', N'Einzelstammvermessung', 1, 1),
(2, N'SCHICHT', N'Schichtholz', 2, 0),
(3, N'GEWICHT', N'Gewichtsvermessung', 3, 0),
(4, N'SUMMEN', N'Summenvermessung', 4, 0),
(5, N'MANTEL', N'Mantelvermessung', 5, 0),
(6, N'HOEHEN', N'Höhenvermessung', 6, 0)
GO
INSERT INTO T_KLST (ID, IST_FSTUCK, IST_KSTUCK) VALUES
(1, 0, 0), (2, 0, 1), (3, 1, 0)
GO
INSERT INTO T_RINDENKENNZ (ID, KURZ, LANG, RINDE_PROZENT) VALUES
(1, N'mR', N'mit Rinde', 0), (2, N'oR', N'ohne Rinde', 0), (3, N'R%', N'Rindenabzug in Prozent', 1)
GO
INSERT INTO T_HOLZART (ID, KURZ, LANG) VALUES
(1, N'FI', N'Fichte'), (2, N'KI', N'Kiefer'), (3, N'BU', N'Buche'), (4, N'EI', N'Eiche'), (5, N'TA', N'Tanne'), (6, N'LA', N'Lärche')
GO
INSERT INTO T_HOLZSORTE (ID, KURZ, LANG) VALUES
(1, N'L', N'Langholz'), (2, N'AS', N'Abschnitte'), (3, N'IL', N'Industrieholz lang'), (4, N'IS', N'Industrieholz kurz'), (5, N'BH', N'Brennholz'), (6, N'EH', N'Energieholz')
GO
INSERT INTO T_GKL (ID, KURZ) VALUES
(1, N'A'), (2, N'B'), (3, N'C'), (4, N'D')
GO
INSERT INTO T_STKL (ID, KURZ) VALUES
(1, N'1b'), (2, N'2a'), (3, N'2b'), (4, N'3a'), (5, N'3b'), (6, N'4'), (7, N'5')
GO
INSERT INTO T_ME (ID, KURZ, LUTRO, SRM, RM, ATTO) VALUES
(1, N'Fm', 0, 0, 0, 0), (2, N'Rm', 0, 0, 1, 0), (3, N'SRm', 0, 1, 0, 0), (4, N't atro', 0, 0, 0, 1), (5, N't lutro', 1, 0, 0, 0)
GO
INSERT INTO T_KALAMITAET (ID, KURZ, LANG) VALUES
(1, N'K', N'Käfer'), (2, N'S', N'Sturm')
GO
INSERT INTO T_NA (ID, KURZ, LANG) VALUES
(1, N'VN', N'Vornutzung'), (2, N'EN', N'Endnutzung')
GO
INSERT INTO T_WALDORT (ID, WO_KURZ, WO_LANG) VALUES
(1, N'12a', N'Hirschgraben'), (2, N'12b', N'Hirschgraben Oberhang'), (3, N'14b', N'Eichhalde'), (4, N'3c', N'Mühlberg'), (5, N'7a', N'Gemeindewald Buchau'), (6, N'20', N'Altholzinsel'), (7, N'31', N'Fremdrevier')
GO
INSERT INTO T_RELTABLE (ID, KURZ, LANG) VALUES
(1, N'PEFC', N'Zertifikat PEFC'), (2, N'FSC', N'Zertifikat FSC'), (3, N'WH', N'Wertholz')
GO
INSERT INTO T_FWJ (ID, LANG) VALUES
(1, N'FWJ 2024/2025'), (2, N'FWJ 2025/2026')
GO
INSERT INTO T_ZUGANGSART (ID, LANG) VALUES
(1, N'Eigener Einschlag'), (2, N'Zukauf')
GO
INSERT INTO T_LIEFERART (ID, LANG) VALUES
(1, N'frei Waldstraße'), (2, N'frei Werk')
GO
INSERT INTO T_EINSCHLAGSART (ID, LANG) VALUES
(1, N'Planmäßige Nutzung'), (2, N'Zufällige Nutzung')
GO
INSERT INTO T_RUECKEART (ID, LANG) VALUES
(1, N'Harvester und Forwarder'), (2, N'Seilschlepper')
GO
INSERT INTO T_ABFUHR (ID, LANG) VALUES
(1, N'Lkw'), (2, N'Bahn')
GO
INSERT INTO T_PROJEKT (ID, LANG) VALUES
(1, N'Durchforstung Nord'), (2, N'Käferholz Süd')
GO
INSERT INTO T_OBJEKT (ID, LANG) VALUES
(1, N'Privatwald'), (2, N'Kommunalwald')
GO
INSERT INTO T_ABFUHRSTATUS (ID, LANG) VALUES
(1, N'bereit zur Abfuhr'), (2, N'teilweise abgefahren')
GO
INSERT INTO T_WEGEZUSTAND (ID, LANG) VALUES
(1, N'gut befahrbar'), (2, N'nur bei Frost befahrbar')
GO
INSERT INTO T_KAT_ADRESS (ID, TYP, LANG) VALUES
(1, N'WALDB', N'Waldbesitzer'), (2, N'KUNDE', N'Kunde'), (3, N'UNTERN', N'Unternehmer')
GO
INSERT INTO ADR (ID, NUMMER, KURZBEZEICHNUNG, FIRMA, ANREDE, VORNAME, NAME, STRASSE, PLZ, ORT, EMAIL) VALUES
(1, N'WB-1001', N'Huber Josef', NULL, N'Herr', N'Josef', N'Huber', N'Waldweg 3', N'83022', N'Rosenheim', N'josef.huber@example.org'),
(2, N'WB-1002', N'Maier Anna', NULL, N'Frau', N'Anna', N'Maier', N'Am Forst 12', N'83024', N'Rosenheim', N'anna.maier@example.org'),
(3, N'WB-1003', N'Gemeinde Buchau', N'Gemeinde Buchau', NULL, NULL, NULL, N'Rathausplatz 1', N'88422', N'Bad Buchau', N'forst@buchau.example.org'),
(4, N'WB-1004', N'Schmid Georg', NULL, N'Herr', N'Georg', N'Schmid', N'Hofstraße 7', N'83109', N'Großkarolinenfeld', NULL),
(10, N'K-2001', N'Sägewerk Alpenholz', N'Sägewerk Alpenholz GmbH', N'Herr', N'Thomas', N'Berger', N'Industriestraße 5', N'83026', N'Rosenheim', N'einkauf@alpenholz.example.com'),
(11, N'K-2002', N'Papierfabrik Inntal', N'Papierfabrik Inntal AG', NULL, NULL, NULL, N'Werkstraße 1', N'83064', N'Raubling', N'holz@inntal.example.com'),
(12, N'K-2003', N'Energiehof Brandl', N'Energiehof Brandl KG', N'Frau', N'Maria', N'Brandl', N'Dorfstraße 20', N'83101', N'Rohrdorf', NULL)
GO
INSERT INTO VERTRAG_KOPF (ID, NUMMER) VALUES
(1, N'V-2026-003')
GO
INSERT INTO GEO_POSITION (ID, GEO) VALUES
(1, geometry::Point(12.1025, 47.8561, 0)),
(2, geometry::Point(12.1041, 47.8573, 0)),
(3, geometry::Point(12.2012, 47.912, 0)),
(4, geometry::Point(12.203, 47.9134, 0)),
(5, geometry::Point(12.051, 47.8011, 0)),
(6, geometry::Point(12.3105, 47.7502, 0)),
(7, geometry::Point(4512345.0, 5301234.0, 0)),
(8, geometry::Point(11.987, 47.6543, 0))
GO
INSERT INTO POLTER (ID, NUMMER, ID_GEO_POSITION, ID_T_ABFUHRSTATUS, ID_T_WEGEZUSTAND, IST_HOLZSCHUTZ, LAGERPLATZ, BEMERKUNG, NL_POLTER_ID) VALUES
(1, N'P-101', 1, 1, 1, 1, N'Waldstraße Abzweig Nord', N'Zuerst abfahren', N'NL-0001001'),
(2, N'P-102', 2, 1, 2, 0, N'Wendeplatz Hirschgraben', NULL, N'NL-0001002'),
(3, N'P-201', 3, 1, 1, 0, N'Eichhalde unten', N'Wertholz getrennt lagern', N'NL-0002001'),
(4, N'P-202', 4, 2, 1, 0, N'Eichhalde oben', NULL, NULL),
(5, N'P-301', 5, 1, 1, 1, N'Mühlbergweg', NULL, N'NL-0003001'),
(6, N'P-401', 6, 1, 2, 0, N'Gemeindeweg 4', NULL, N'NL-0004001'),
(7, N'P-402', NULL, 1, NULL, 0, N'Gemeindeweg 7', NULL, NULL),
(8, N'P-501', 7, 2, 1, 0, N'Altholzinsel', NULL, N'NL-0005001'),
(9, N'P-601', 8, 1, 1, 0, N'Fremdrevier Weg 1', NULL, NULL)
GO
INSERT INTO HAB_KOPF (ID, NAME, DATUM_HAB, DATUM_DU, BEMERKUNG_INTERN, ID_ACL, ID_T_FWJ) VALUES
(1, N'HL 101 Hirschgraben', DATEADD(dd, -3, GETDATE()), DATEADD(dd, -2, GETDATE()), N'Intern: Liste 1 geprüft', 2, 2),
(2, N'HL 102 Eichhalde', DATEADD(dd, -6, GETDATE()), DATEADD(dd, -5, GETDATE()), N'Intern: Liste 2 geprüft', 3, 2),
(3, N'HL 103 Mühlberg', DATEADD(dd, -10, GETDATE()), DATEADD(dd, -9, GETDATE()), N'Intern: Liste 3 geprüft', 4, 2),
(4, N'HL 104 Gemeindewald', DATEADD(dd, -15, GETDATE()), DATEADD(dd, -14, GETDATE()), N'Intern: Liste 4 geprüft', 2, 2),
(5, N'HL 105 Altbestand', DATEADD(dd, -400, GETDATE()), DATEADD(dd, -399, GETDATE()), N'Intern: Liste 5 geprüft', 2, 1),
(6, N'HL 106 Fremdrevier', DATEADD(dd, -4, GETDATE()), DATEADD(dd, -3, GETDATE()), N'Intern: Liste 6 geprüft', 5, 2)
GO
INSERT INTO HAB_KOPF_DEF (ID_HAB_KOPF, ID_ADR_WB, ID_T_ZUGANGSART, ID_T_LIEFERART_EK, ID_T_LIEFERART_VK, ID_T_EINSCHLAGSART, ID_T_RUECKEART, ID_T_ABFUHR, ID_T_PROJEKT, ID_T_OBJEKT, ID_T_RELTABLE1, BEMERKUNG, LAGERORT, FREIDATUM1, FREITEXT1, FREINUM1) VALUES
(1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, N'Durchforstung Fichte mit Abfuhr bis Monatsende', N'Waldstraße Hirschgraben', DATEADD(dd, -10, GETDATE()), N'Sortiment nach Vertrag', 12.5),
(2, 1, 2, 1, 2, 2, 2, 1, 1, 1, 1, N'Laubholz mit Wertholz von zwei Waldbesitzern', N'Eichhalde', DATEADD(dd, -13, GETDATE()), N'Sortiment nach Vertrag', 12.5),
(3, 4, 1, 1, 1, 1, 2, 1, 1, 1, 1, N'Mantelvermessung Fichte', N'Mühlbergweg', DATEADD(dd, -17, GETDATE()), N'Sortiment nach Vertrag', 12.5),
(4, 3, 1, 1, 1, 1, 1, 2, 2, 2, 1, N'Schichtholz mit Höhenvermessung', N'Gemeindeweg', DATEADD(dd, -22, GETDATE()), N'Sortiment nach Vertrag', 12.5),
(5, 1, 1, 1, 1, 2, 1, 1, 1, 1, 1, N'Altliste aus dem Vorjahr', N'Altholzinsel', DATEADD(dd, -407, GETDATE()), N'Sortiment nach Vertrag', 12.5),
(6, 2, 2, 1, 2, 1, 1, 1, 2, 1, 1, N'Liste eines fremden Betriebs', N'Fremdrevier', DATEADD(dd, -11, GETDATE()), N'Sortiment nach Vertrag', 12.5)
GO
INSERT INTO HAB_LOS_KOPF (ID, LOSNR, DATUM_LOS, BEMERKUNG, LAGERORT, ID_T_ZUGANGSART, ID_T_RUECKEART, ID_T_ABFUHR, FREITEXT1) VALUES
(1, N'101', DATEADD(dd, -4, GETDATE()), N'Langholz Fichte', N'Waldstraße Abzweig Nord', 1, 1, 1, N'Los 101'),
(2, N'102', DATEADD(dd, -4, GETDATE()), N'Abschnitte und Kiefer', N'Waldstraße Abzweig Nord', 1, 1, 1, N'Los 102'),
(3, N'103', DATEADD(dd, -3, GETDATE()), N'Oberhang mit Schichtholz', N'Wendeplatz Hirschgraben', 1, 2, 1, N'Los 103'),
(4, N'201', DATEADD(dd, -7, GETDATE()), N'Wertholz Huber', N'Eichhalde unten', 1, 2, 1, N'Los 201'),
(5, N'202', DATEADD(dd, -6, GETDATE()), N'Industrieholz Maier', N'Eichhalde oben', 1, 1, 1, N'Los 202'),
(6, N'301', DATEADD(dd, -11, GETDATE()), N'Mantel Teil 1', N'Mühlbergweg', 1, 1, 1, N'Los 301'),
(7, N'302', DATEADD(dd, -10, GETDATE()), N'Mantel Teil 2 und Lärche', N'Mühlbergweg', 1, 1, 1, N'Los 302'),
(8, N'401', DATEADD(dd, -16, GETDATE()), N'Höhenvermessung', N'Gemeindeweg 4', 1, 1, 1, N'Los 401'),
(9, N'402', DATEADD(dd, -15, GETDATE()), N'Brennholz und Hackgut', N'Gemeindeweg 7', 1, 2, 1, N'Los 402'),
(10, N'501', DATEADD(dd, -401, GETDATE()), N'Eiche alt', N'Altholzinsel', 1, 1, 1, N'Los 501'),
(11, N'502', DATEADD(dd, -400, GETDATE()), N'Buche alt', N'Altholzinsel', 1, 1, 1, N'Los 502'),
(12, N'601', DATEADD(dd, -5, GETDATE()), N'Fremd 1', N'Fremdrevier Weg 1', 1, 1, 1, N'Los 601'),
(13, N'602', DATEADD(dd, -4, GETDATE()), N'Fremd 2', N'Fremdrevier Weg 1', 1, 1, 1, N'Los 602')
GO
INSERT INTO HAB (ID, ID_HAB_KOPF, ID_LOS_KOPF, ID_POLTER, ID_T_HABART, ID_T_ERFASSUNGSART, ID_T_KLST, ID_T_RINDENKENNZ, ID_T_HOLZART, ID_T_HOLZSORTE, ID_T_GKL, ID_T_STKL, ID_T_ME, ID_T_KALAMITAET, ID_T_NA, ID_T_WALDORT, HAB_MANTEL_ID, NUMMER, BEMERKUNG, LAENGE, DM, STK, MENGE, KUBATUR, MENGE_RM, MENGE_SRM, MENGE_LUTRO, MENGE_ATTO, UFAKT_RM, UFAKT_SRM, UFAKT_LUTRO, UFAKT_ATTO, RINDE_PROZENT, RINDE_WERT) VALUES
(1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 2, 3, 1, NULL, 2, 1, NULL, N'1', N'Rotfäule am Stammfuß', 18.0, 31.0, 1, NULL, 1.359, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(2, 1, 1, 1, 1, 1, 1, 1, 1, 1, 2, 4, 1, NULL, 2, 1, NULL, N'2', NULL, 20.0, 38.0, 1, NULL, 2.268, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(3, 1, 1, 1, 1, 1, 1, 1, 1, 1, 3, 3, 1, 1, 2, 1, NULL, N'3', NULL, 16.0, 29.0, 1, NULL, 1.057, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(4, 1, 2, 1, 1, 1, 2, 1, 1, 2, 2, 3, 1, NULL, 2, 1, NULL, N'4', NULL, 5.0, 30.0, 1, NULL, 0.353, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(5, 1, 2, 1, 1, 1, 3, 1, 1, 2, 2, 3, 1, NULL, 2, 1, NULL, N'5', NULL, 5.0, 27.0, 1, NULL, 0.286, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(6, 1, 2, 1, 1, 1, 1, 1, 2, 1, 3, 4, 1, NULL, 2, 1, NULL, N'6', NULL, 17.0, 36.0, 1, NULL, 1.73, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(7, 1, 3, 2, 1, 1, 1, 3, 5, 1, 2, 5, 1, NULL, 2, 2, NULL, N'7', NULL, 19.0, 45.0, 1, NULL, 3.022, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 1, 8.0),
(8, 1, 3, 2, 1, 2, NULL, 1, 1, 3, NULL, NULL, 2, NULL, 1, 2, NULL, N'8', NULL, 3.0, NULL, NULL, 24.0, 16.8, 24.0, NULL, NULL, NULL, 0.7, NULL, NULL, NULL, NULL, NULL),
(9, 1, 3, 2, 1, 2, NULL, 1, 3, 5, NULL, NULL, 2, NULL, 1, 2, NULL, N'9', NULL, 1.0, NULL, NULL, 12.0, 8.4, 12.0, NULL, NULL, NULL, 0.7, NULL, NULL, NULL, NULL, NULL),
(10, 1, 3, 2, 1, 2, NULL, 1, 2, 6, NULL, NULL, 3, NULL, 1, 2, NULL, N'10', NULL, 1.0, NULL, NULL, 40.0, 16.0, NULL, 40.0, NULL, NULL, NULL, 0.4, NULL, NULL, NULL, NULL),
(11, 2, 4, 3, 1, 1, 1, 1, 3, 1, 2, 4, 1, NULL, 2, 3, NULL, N'1', NULL, 12.0, 42.0, 1, NULL, 1.663, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(12, 2, 4, 3, 1, 1, 1, 1, 4, 1, 1, 6, 1, NULL, 2, 3, NULL, N'2', NULL, 8.5, 55.0, 1, NULL, 2.019, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 3.0),
(13, 2, 4, 3, 1, 1, 1, 1, 4, 1, 2, 5, 1, NULL, 2, 3, NULL, N'3', NULL, 10.0, 47.0, 1, NULL, 1.735, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(14, 2, 4, 3, 1, 4, 1, NULL, 3, 2, 3, 3, 1, NULL, 2, 3, NULL, N'4', NULL, 4.0, 28.0, 15, NULL, 3.695, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, NULL),
(15, 2, 5, 4, 1, 3, NULL, NULL, 1, 4, NULL, NULL, 4, NULL, 1, 3, NULL, N'5', NULL, 2.0, NULL, NULL, 18.5, 40.7, NULL, NULL, NULL, 18.5, NULL, NULL, NULL, 2.2, NULL, NULL),
(16, 2, 5, 4, 1, 3, NULL, NULL, 2, 4, NULL, NULL, 5, NULL, 1, 3, NULL, N'6', NULL, 2.0, NULL, NULL, 25.0, 27.5, NULL, NULL, 25.0, NULL, NULL, NULL, 1.1, NULL, NULL, NULL),
(17, 2, 5, 4, 2, 1, 1, 1, 4, 1, 3, 4, 1, NULL, 2, 3, NULL, N'7', NULL, 9.0, 37.0, 1, NULL, 0.968, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(18, 2, 5, 4, 2, 1, 1, 1, 3, 1, 3, 3, 1, NULL, 2, 3, NULL, N'8', NULL, 11.0, 33.0, 1, NULL, 0.941, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(19, 3, 6, 5, 1, 5, 1, 1, 1, 1, 2, 3, 1, NULL, 2, 4, 1, N'1', NULL, 18.0, 30.0, 42, NULL, 31.5, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
(20, 3, 6, 5, 1, 5, 1, 1, 1, 1, 2, 4, 1, NULL, 2, 4, 1, N'2', NULL, 19.0, 36.0, 25, NULL, 28.75, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
(21, 3, 7, 5, 1, 5, 1, 1, 1, 1, 3, 2, 1, NULL, 2, 4, 1, N'3', NULL, 16.0, 25.0, 18, NULL, 9.9, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
(22, 3, 7, 5, 1, 1, 1, 1, 6, 1, 1, 5, 1, NULL, 2, 4, NULL, N'4', NULL, 15.0, 46.0, 1, NULL, 2.493, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(23, 3, 7, 5, 1, 1, 1, 1, 1, 2, 2, 2, 1, NULL, 2, 4, NULL, N'5', NULL, 4.0, 24.0, 1, NULL, 0.181, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(24, 4, 8, 6, 1, 6, NULL, 1, 1, 3, NULL, NULL, 2, NULL, 1, 5, NULL, N'1', NULL, 2.0, NULL, NULL, 36.0, 25.92, 36.0, NULL, NULL, NULL, 0.72, NULL, NULL, NULL, NULL, NULL),
(25, 4, 8, 6, 1, 6, NULL, 1, 2, 3, NULL, NULL, 2, NULL, 1, 5, NULL, N'2', NULL, 3.0, NULL, NULL, 28.5, 19.95, 28.5, NULL, NULL, NULL, 0.7, NULL, NULL, NULL, NULL, NULL),
(26, 4, 9, 7, 1, 2, NULL, 1, 3, 5, NULL, NULL, 2, NULL, 1, 5, NULL, N'3', NULL, 1.0, NULL, NULL, 20.0, 14.0, 20.0, NULL, NULL, NULL, 0.7, NULL, NULL, NULL, NULL, NULL),
(27, 4, 9, 7, 1, 2, NULL, 1, 1, 6, NULL, NULL, 3, NULL, 1, 5, NULL, N'4', NULL, 1.0, NULL, NULL, 60.0, 24.0, NULL, 60.0, NULL, NULL, NULL, 0.4, NULL, NULL, NULL, NULL),
(28, 5, 10, 8, 1, 1, 1, 1, 4, 1, 1, 7, 1, NULL, 2, 6, NULL, N'1', NULL, 7.0, 62.0, 1, NULL, 2.113, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(29, 5, 10, 8, 1, 1, 1, 1, 4, 1, 2, 6, 1, NULL, 2, 6, NULL, N'2', NULL, 8.0, 52.0, 1, NULL, 1.699, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(30, 5, 11, 8, 1, 1, 1, 1, 3, 1, 2, 5, 1, NULL, 2, 6, NULL, N'3', NULL, 10.0, 45.0, 1, NULL, 1.59, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(31, 5, 11, 8, 1, 2, NULL, 1, 4, 5, NULL, NULL, 2, NULL, 1, 6, NULL, N'4', NULL, 1.0, NULL, NULL, 15.0, 10.5, 15.0, NULL, NULL, NULL, 0.7, NULL, NULL, NULL, NULL, NULL),
(32, 6, 12, 9, 1, 1, 1, 1, 1, 1, 2, 3, 1, NULL, 2, 7, NULL, N'1', NULL, 16.0, 30.0, 1, NULL, 1.131, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(33, 6, 13, 9, 1, 1, 1, 1, 1, 1, 3, 2, 1, NULL, 2, 7, NULL, N'2', NULL, 14.0, 24.0, 1, NULL, 0.633, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(34, 1, 1, 2, 1, 1, 1, 1, 1, 1, 2, 3, 1, NULL, 2, 2, NULL, N'11', NULL, 14.0, 32.0, 1, NULL, 1.126, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(35, 1, 2, 2, 1, 1, 1, 1, 2, 1, 3, 2, 1, NULL, 2, 1, NULL, N'12', NULL, 12.0, 26.0, 1, NULL, 0.637, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 0, 2.0),
(36, 4, 9, 7, 1, 2, NULL, 1, 3, 5, NULL, NULL, 2, NULL, 1, 5, NULL, N'5', NULL, 1.0, NULL, 4, 8.0, 5.6, 8.0, NULL, NULL, NULL, 0.7, NULL, NULL, NULL, NULL, NULL),
(37, 2, 5, 4, 1, 3, NULL, NULL, 3, 4, NULL, NULL, 4, NULL, 1, 3, NULL, N'9', NULL, 2.0, NULL, 6, 6.0, 13.2, NULL, NULL, NULL, 6.0, NULL, NULL, NULL, 2.2, NULL, NULL),
(38, 3, 7, 5, 1, 5, 1, 1, 5, 1, 2, 4, 1, NULL, 2, 4, 2, N'6', NULL, 17.0, 34.0, 12, NULL, 19.116, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL)
GO
INSERT INTO HAB_ZUSATZ (ID_HAB, ID_T_RELTABLE1, FREIDATUM1, FREITEXT1, FREINUM1, FREIBIT1) VALUES
(1, 1, DATEADD(dd, -3, GETDATE()), N'Wertholz', 1.5, 1),
(2, 1, DATEADD(dd, -3, GETDATE()), N'Normal', 0.0, 0),
(12, 3, DATEADD(dd, -7, GETDATE()), N'Furnier', 2.25, 1)
GO
INSERT INTO HAB_RECH_DATA (ID_HAB, ID_ADR, ID_T_KAT_ADRESS, ID_VERTRAG_KOPF) VALUES
(1, 1, 1, NULL), (2, 1, 1, NULL), (3, 1, 1, NULL), (4, 1, 1, NULL), (5, 1, 1, NULL), (6, 1, 1, NULL), (7, 1, 1, NULL), (8, 1, 1, NULL),
(9, 1, 1, NULL), (10, 1, 1, NULL), (11, 1, 1, NULL), (12, 1, 1, NULL), (13, 1, 1, NULL), (14, 1, 1, NULL), (15, 2, 1, NULL), (16, 2, 1, NULL),
(17, 2, 1, NULL), (18, 2, 1, NULL), (19, 4, 1, NULL), (20, 4, 1, NULL), (21, 4, 1, NULL), (22, 4, 1, NULL), (23, 4, 1, NULL), (24, 3, 1, NULL),
(25, 3, 1, NULL), (26, 3, 1, NULL), (27, 3, 1, NULL), (28, 1, 1, NULL), (29, 1, 1, NULL), (30, 1, 1, NULL), (31, 1, 1, NULL), (32, 2, 1, NULL),
(33, 2, 1, NULL), (1, 10, 2, 1), (2, 10, 2, 1), (3, 10, 2, 1), (34, 1, 1, NULL), (35, 1, 1, NULL), (36, 3, 1, NULL),
(37, 2, 1, NULL), (38, 4, 1, NULL)
GO
INSERT INTO HAB_MANTEL (MANTEL_ID, LAENGE, DM, STK, KUBATUR, RINDE_WERT, ID_T_RINDENKENNZ, ID_T_HOLZART, ID_T_HOLZSORTE, ID_T_GKL, ID_T_STKL) VALUES
(1, 18.0, 31.0, 1, 1.359, 2.0, 1, 1, 1, 2, 3),
(1, 20.0, 36.0, 1, 2.036, 2.0, 1, 1, 1, 2, 4),
(1, 17.0, 26.0, 1, 0.903, 2.0, 1, 1, 1, 3, 2),
(1, 19.0, 40.0, 1, 2.388, 2.0, 1, 1, 1, 2, 5),
(2, 17.0, 33.0, 1, 1.454, 2.0, 1, 5, 1, 2, 4),
(2, 18.0, 35.0, 1, 1.732, 2.0, 1, 5, 1, 2, 4)
GO
INSERT INTO HAB_HOEHEN_KOPF (ID, LANG_V, LANG_A_V, LANG_B_V, LANG_H, LANG_A_H, LANG_B_H, HOEHE_B_V, HOEHE_B_H, VOL_C, REDFAKTOR) VALUES
(1, 12.0, 8.0, 4.0, 12.0, 7.5, 4.5, 1.1, 1.05, 1.5, 0.95),
(2, 9.5, 9.5, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 1.0)
GO
INSERT INTO HAB_HOEHEN_HAB (ID_HAB, ID_HAB_HOEHEN_KOPF) VALUES
(24, 1), (25, 2)
GO
INSERT INTO HAB_HOEHEN (ID_HAB_HOEHEN_KOPF, HEIGHT, IST_HINTEN) VALUES
(1, 1.8, 0), (1, 1.85, 0), (1, 1.9, 0), (1, 1.95, 0), (1, 2.0, 0), (1, 1.92, 0), (1, 1.88, 0), (1, 1.84, 0),
(1, 1.79, 0), (1, 1.83, 0), (1, 1.9, 0), (1, 1.75, 1), (1, 1.8, 1), (1, 1.82, 1), (1, 1.86, 1), (1, 1.9, 1),
(1, 1.88, 1), (1, 1.81, 1), (1, 1.78, 1), (1, 1.76, 1), (1, 1.8, 1), (2, 1.6, 0), (2, 1.65, 0), (2, 1.7, 0),
(2, 1.62, 0), (2, 1.58, 0), (2, 1.66, 0)
GO
INSERT INTO RECH_KOPF (ID, NUMMER, ID_ADR_KU, ID_T_KAT_ADRESS) VALUES
(11, N'2026/001', 10, 2), (12, N'R-2026-002', 10, 2)
GO
INSERT INTO RECH_HOLZ_HAB (ID_RECH_KOPF, ID_HAB) VALUES
(11, 1), (11, 2), (11, 3), (11, 4), (11, 5), (11, 6), (11, 7), (11, 11),
(11, 12), (11, 13), (11, 14), (11, 15), (11, 16), (12, 22), (12, 23)
GO
INSERT INTO ANGEBOT_KOPF (ID, NUMMER, ID_ADR_KU) VALUES
(21, N'A-2026-014', 11)
GO
INSERT INTO ANGEBOT_HOLZ_HAB (ID_ANGEBOT_KOPF, ID_HAB) VALUES
(21, 8), (21, 9), (21, 10), (21, 24), (21, 25), (21, 26), (21, 27)
GO
INSERT INTO BM_KOPF (ID, NAME, ID_ADR_KU) VALUES
(31, N'BM-2026-07', 12)
GO
INSERT INTO BM_HAB (ID_BM_KOPF, ID_HAB) VALUES
(31, 19), (31, 20), (31, 21), (31, 22), (31, 23), (31, 28), (31, 29), (31, 30),
(31, 31)
GO
