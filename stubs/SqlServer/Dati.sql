-- Sample data for the SQL Server stand-in, loaded after Schema.sql; Richiesta.txt asks for it.
INSERT INTO EstrattoreProfondoVersioni VALUES ('3.5.0', '2025-01-10 00:00:00'), ('3.6.0', '2026-06-01 00:00:00');
INSERT INTO ElencoPeriodi VALUES (1, 10), (3, 60), (4, 1440), (5, 5);
INSERT INTO TranscodificaTipologia VALUES (1, 1), (161, 1);
INSERT INTO ElencoStatiValore VALUES (0, 'Valido'), (-1, 'Invalido');
-- 101 measurements (M), 102 real time (R), 103 hourly (H), 104 daily (G), 105 originals (O).
INSERT INTO Sensori VALUES (101, 161, 5), (102, 1, 10), (103, 1, 60), (104, 1, 60), (105, 1, 10);
INSERT INTO LegameSensorePerArea VALUES (101, 4, 'REM_Dati', 'Misure'), (102, 4, 'REM_Dati', 'Misure'),
    (103, 4, 'REM_DatiOrari', 'Orari'), (104, 4, 'REM_DatiOrari', 'Orari'), (105, 2, 'REM_DatiOriginali', 'Originali');
INSERT INTO ElencoFunzioniPerSensore VALUES (101, 5, 1, 1), (102, 1, 1, 1), (103, 3, 1, 1), (104, 4, 1, 1), (105, 1, 1, 1);
INSERT INTO FattoriConversione VALUES (101, 0.001), (104, 10);
WITH RECURSIVE Minuti(Data) AS (SELECT '2026-01-05 00:00:00' UNION ALL
    SELECT datetime(Data, '+1 minute') FROM Minuti WHERE Data < '2026-01-08 00:00:00')
INSERT INTO SerieTemporale SELECT Data FROM Minuti;

-- 101: a gap at 10:15 and an invalid reading at 10:20.
INSERT INTO REM_Dati.Misure VALUES (101, 1, 1, 5, '2026-01-05 10:00:00', 12.3456, 0, '2026-01-05 10:01:00'),
    (101, 1, 1, 5, '2026-01-05 10:05:00', 12.5, 0, '2026-01-05 10:06:00'),
    (101, 1, 1, 5, '2026-01-05 10:10:00', 12.75, 0, '2026-01-05 10:11:00'),
    (101, 1, 1, 5, '2026-01-05 10:20:00', 99.9, -1, '2026-01-05 10:21:00'),
    (101, 1, 1, 5, '2026-01-05 10:25:00', 13.0004, 0, '2026-01-05 10:26:00');
INSERT INTO REM_Dati.Misure VALUES (102, 1, 1, 1, '2026-01-05 10:00:00', 4.26, 0, '2026-01-05 10:01:00'),
    (102, 1, 1, 1, '2026-01-05 10:10:00', 4.31, 0, '2026-01-05 10:11:00'),
    (102, 1, 1, 1, '2026-01-05 10:30:00', 4.5, 0, '2026-01-05 10:31:00');
INSERT INTO REM_DatiOrari.Orari VALUES (103, 1, 1, 3, '2026-01-05 00:00:00', 1.04, 0, '2026-01-05 01:00:00'),
    (103, 1, 1, 3, '2026-01-05 01:00:00', 1.55, 0, '2026-01-05 02:00:00'),
    (103, 1, 1, 3, '2026-01-05 03:00:00', 2.0, 0, '2026-01-05 04:00:00');
INSERT INTO REM_DatiOrari.Orari VALUES (104, 1, 1, 4, '2026-01-05 00:00:00', 7.25, 0, '2026-01-06 01:00:00'),
    (104, 1, 1, 4, '2026-01-07 00:00:00', 6.5, 0, '2026-01-08 01:00:00');
-- 105: the reading of 10:10 was inserted again later with another value.
INSERT INTO REM_DatiOriginali.Originali VALUES (105, 1, 1, 1, '2026-01-05 10:00:00', 3.3, 0, '2026-01-05 10:01:00'),
    (105, 1, 1, 1, '2026-01-05 10:10:00', 3.4, 0, '2026-01-05 10:11:00'),
    (105, 1, 1, 1, '2026-01-05 10:10:00', 3.9, 0, '2026-01-05 12:00:00');
