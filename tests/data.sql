-- The rows the tests read and change, loaded anew before each run.
TRUNCATE articles, publisherzones, zones, publishers RESTART IDENTITY;
INSERT INTO publishers (name, usr, pwd, plevel, permissions) VALUES
  ('Ann Admin', 'admin', 'secret', 2, 'zones,users'),
  ('Ed Editor', 'editor', 'secret', 1, 'articles'),
  ('Pat Publisher', 'pub', 'secret', 0, '');
INSERT INTO zones (parentid, name) VALUES (0, 'News'), (0, 'Sports'), (1, 'Local');
INSERT INTO publisherzones VALUES (2, 2);
INSERT INTO articles (zoneid, publisherid, headline, status, posted, startdate, expiredate, featured, tags) VALUES
  (1, 3, 'Election results', 1, '2026-01-10 09:00', '2026-01-10', NULL, true, 'politics, vote'),
  (3, 3, 'Local fair opens', 1, '2026-01-11 10:30', '2026-01-11', NULL, false, 'fair'),
  (2, 2, 'Cup final tonight', 1, '2026-01-12 18:00', '2026-01-12', NULL, false, 'football'),
  (2, 3, 'Pending match report', 2, '2026-01-13 08:00', '2026-01-20', NULL, false, 'football'),
  (1, 1, 'Old news', 1, '2025-01-01 08:00', '2025-01-01', '2025-02-01', false, ''),
  (1, 1, 'Archive me by id', 1, '2026-01-05 08:00', '2026-01-05', NULL, false, ''),
  (2, 2, 'Tennis open', 1, '2026-01-14 12:00', '2026-01-14', '2099-01-01', false, 'tennis');
