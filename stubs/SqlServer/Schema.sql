-- Schema of the SQL Server stand-in: the registry REM_Anagrafica and the data databases, each an
-- attached SQLite database, with the tables, columns and view that EstrazioneDati queries.
-- Datetime columns use the stand-in's DATETIME collation.
ATTACH DATABASE ':memory:' AS REM_Anagrafica;
ATTACH DATABASE ':memory:' AS REM_Dati;
ATTACH DATABASE ':memory:' AS REM_DatiOrari;
ATTACH DATABASE ':memory:' AS REM_DatiOriginali;

CREATE TABLE REM_Anagrafica.EstrattoreProfondoVersioni (Versione TEXT, DataRilascio DATETIME COLLATE DATETIME);
CREATE TABLE REM_Anagrafica.LegameSensorePerArea (idSensore INTEGER, IdAreaMem INTEGER, NomeDB TEXT, NomeTabella TEXT);
CREATE TABLE REM_Anagrafica.Sensori (idSensore INTEGER, idTipoSensore INTEGER, Frequenza INTEGER);
CREATE TABLE REM_Anagrafica.ElencoPeriodi (idPeriodo INTEGER, DurataMinuti INTEGER);
CREATE TABLE REM_Anagrafica.ElencoFunzioniPerSensore (idSensore INTEGER, idPeriodo INTEGER, idOperatore INTEGER, idFunzione INTEGER);
CREATE TABLE REM_Anagrafica.TranscodificaTipologia (idTipologia INTEGER, idTipoStazione INTEGER);
CREATE TABLE REM_Anagrafica.SerieTemporale (Data DATETIME COLLATE DATETIME);
CREATE TABLE REM_Anagrafica.ElencoStatiValore (ValoreStato INTEGER, Descrizione TEXT);
-- Read by cp_convFatt(idSensore).
CREATE TABLE REM_Anagrafica.FattoriConversione (idSensore INTEGER, Fattore REAL);
CREATE VIEW REM_Anagrafica.v_ElencoDettagliFunzionePerSensore AS
    SELECT idSensore, idPeriodo, idOperatore, idFunzione FROM ElencoFunzioniPerSensore;

CREATE TABLE REM_Dati.Misure (idSensore INTEGER, idFunzione INTEGER, idOperatore INTEGER, idPeriodo INTEGER,
    Data DATETIME COLLATE DATETIME, Valore REAL, Stato INTEGER, DataInserimento DATETIME COLLATE DATETIME);
CREATE TABLE REM_DatiOrari.Orari (idSensore INTEGER, idFunzione INTEGER, idOperatore INTEGER, idPeriodo INTEGER,
    Data DATETIME COLLATE DATETIME, Valore REAL, Stato INTEGER, DataInserimento DATETIME COLLATE DATETIME);
CREATE TABLE REM_DatiOriginali.Originali (idSensore INTEGER, idFunzione INTEGER, idOperatore INTEGER, idPeriodo INTEGER,
    Data DATETIME COLLATE DATETIME, Valore REAL, Stato INTEGER, DataInserimento DATETIME COLLATE DATETIME);
