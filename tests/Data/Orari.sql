-- H and G: 231 has hourly (period 3) and daily (period 4) rows.
INSERT INTO Sensori VALUES (231, 1, 60);
INSERT INTO LegameSensorePerArea VALUES (231, 4, 'REM_DatiOrari', 'Orari');
INSERT INTO ElencoFunzioniPerSensore VALUES (231, 3, 1, 1), (231, 4, 1, 1);
INSERT INTO REM_DatiOrari.Orari VALUES (231, 1, 1, 4, '2026-01-05 00:00:00', 7.25, 0, NULL),
    (231, 1, 1, 4, '2026-01-06 00:00:00', 6, 0, NULL),
    (231, 1, 1, 3, '2026-01-05 01:00:00', 1.5, 0, NULL),
    (231, 1, 1, 3, '2026-01-05 02:00:00', 3.25, 0, NULL),
    (231, 1, 1, 3, '2026-01-05 03:00:00', 2, 0, NULL),
    (231, 1, 1, 3, '2026-01-06 00:00:00', 4, 0, NULL),
    (231, 1, 1, 3, '2026-01-06 01:00:00', 5, 0, NULL);
