-- Registry rows that every test shares; each test adds its sensors.
INSERT INTO EstrattoreProfondoVersioni VALUES ('3.5.0', '2025-01-10 00:00:00'), ('3.6.0', '2026-06-01 00:00:00');
INSERT INTO ElencoPeriodi VALUES (1, 10), (3, 60), (4, 1440), (5, 5);
INSERT INTO TranscodificaTipologia VALUES (1, 1), (2, 1), (10, 1), (161, 1);
WITH RECURSIVE Minuti(Data) AS (SELECT '2026-01-05 00:00:00' UNION ALL
    SELECT datetime(Data, '+1 minute') FROM Minuti WHERE Data < '2026-01-07 00:00:00')
INSERT INTO SerieTemporale SELECT Data FROM Minuti;
