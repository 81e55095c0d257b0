-- R: 211 with operator 4, 212 with operator 3 only, 213 of type 2.
INSERT INTO Sensori VALUES (211, 1, 10), (212, 1, 10), (213, 2, 10);
INSERT INTO LegameSensorePerArea VALUES (211, 4, 'REM_Dati', 'Misure'), (212, 4, 'REM_Dati', 'Misure'), (213, 4, 'REM_Dati', 'Misure');
INSERT INTO ElencoFunzioniPerSensore VALUES (211, 1, 4, 1), (212, 1, 3, 1), (213, 1, 4, 1);
INSERT INTO REM_Dati.Misure VALUES (211, 1, 4, 1, '2026-01-05 10:00:00', 1.26, 0, NULL),
    (211, 2, 4, 1, '2026-01-05 10:10:00', 9, 0, NULL),
    (212, 1, 3, 1, '2026-01-05 10:00:00', 2.5, 0, NULL),
    (213, 1, 4, 1, '2026-01-05 10:00:00', 3, 0, NULL),
    (213, 3, 4, 1, '2026-01-05 10:10:00', 4, 0, NULL),
    (213, 3, 4, 5, '2026-01-05 10:20:00', 5, 0, NULL);
