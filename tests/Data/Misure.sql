-- M: a rain gauge (type 10) and a type 161 sensor, with a conversion factor.
INSERT INTO Sensori VALUES (201, 10, 5), (202, 161, 5);
INSERT INTO LegameSensorePerArea VALUES (201, 4, 'REM_Dati', 'Misure'), (202, 4, 'REM_Dati', 'Misure');
INSERT INTO ElencoFunzioniPerSensore VALUES (201, 5, 1, 1), (202, 5, 1, 1);
INSERT INTO FattoriConversione VALUES (202, 0.5);
INSERT INTO REM_Dati.Misure VALUES (201, 1, 1, 5, '2026-01-05 10:00:00', 12.46, 0, NULL),
    (201, 1, 1, 5, '2026-01-05 10:05:00', 3.5, 0, NULL),
    (201, 1, 1, 1, '2026-01-05 10:10:00', 7, 0, NULL),
    (201, 1, 1, 5, '2026-01-05 10:15:00', 8, -1, NULL),
    (201, 1, 1, 5, '2026-01-05 12:00:00', 9, 0, NULL),
    (202, 1, 1, 5, '2026-01-05 10:00:00', 12.4567, 0, NULL);
