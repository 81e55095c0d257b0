-- O: the reading of 10:00 was inserted again later with another value.
INSERT INTO Sensori VALUES (241, 1, 10);
INSERT INTO LegameSensorePerArea VALUES (241, 2, 'REM_DatiOriginali', 'Originali');
INSERT INTO ElencoFunzioniPerSensore VALUES (241, 1, 1, 1);
INSERT INTO REM_DatiOriginali.Originali VALUES (241, 1, 1, 1, '2026-01-05 10:00:00', 3.3, 0, '2026-01-05 10:01:00'),
    (241, 1, 1, 1, '2026-01-05 10:00:00', 3.9, 0, '2026-01-05 11:00:00'),
    (241, 1, 1, 1, '2026-01-05 10:10:00', 3.4, 0, '2026-01-05 10:11:00');
