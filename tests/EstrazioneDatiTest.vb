Imports System.IO
Imports Xunit

Public Class EstrazioneDatiTest

    <Fact>
    Public Sub Misure_PeriodoCinqueConLaPrecisioneDelTipoDiSensore()
        Using e As New Estrazione(Estrazione.Dati("Misure.sql"))
            e.Esegui({"M|201|2026-01-05 10:00|2026-01-05 11:00", "M|202|2026-01-05 10:00|2026-01-05 11:00"})
            ' Type 10 has no decimals, 161 three; other periods, invalid rows and later rows are left out.
            Assert.Equal({"201|2026-01-05 10:00:00.000|12", "201|2026-01-05 10:05:00.000|4"}, e.Righe("201_M_0.txt"))
            Assert.Equal({"202|2026-01-05 10:00:00.000|12.457"}, e.Righe("202_M_0.txt"))
            Assert.Matches("Inizio Attività[\s\S]*Fine Attività", e.Log())
        End Using
    End Sub

    <Fact>
    Public Sub TempoReale_FileDellOperatoreTrovato()
        Using e As New Estrazione(Estrazione.Dati("TempoReale.sql"))
            e.Esegui({"R|211|2026-01-05 10:00|2026-01-05 11:00", "R|212|2026-01-05 10:00|2026-01-05 11:00", "R|213|2026-01-05 10:00|2026-01-05 11:00"})
            Assert.Equal({"211|2026-01-05 10:00:00.000|1.3"}, e.Righe("211_R_4.txt"))
            ' Found only by the second lookup, operator 3 with function 1.
            Assert.Equal({"212|2026-01-05 10:00:00.000|2.5"}, e.Righe("212_R_3.txt"))
            ' Type 2: function 1 and function 3 of the sensor's period.
            Assert.Equal({"213|2026-01-05 10:00:00.000|3.0", "213|2026-01-05 10:10:00.000|4.0"}, e.Righe("213_R_4.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Orari_RigheDelPeriodoTre()
        Using e As New Estrazione(Estrazione.Dati("Orari.sql"))
            e.Esegui({"H|231|2026-01-05 00:00|2026-01-05 03:00"})
            Assert.Equal({"231|2026-01-05 01:00:00.000|1.5", "231|2026-01-05 02:00:00.000|3.3", "231|2026-01-05 03:00:00.000|2.0"}, e.Righe("231_H_1.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Giornalieri_RigheDelGiornoMassimoEMinimo()
        Using e As New Estrazione(Estrazione.Dati("Orari.sql"))
            Dim richiesta = {"G|231|2026-01-05 10:00|2026-01-06 10:00"}
            e.Esegui(richiesta)
            Assert.Equal({"231|2026/01/05|7.3", "231|2026/01/06|6.0"}, e.Righe("231_G_0.txt"))
            e.Esegui(richiesta, "Funzione=12")
            Assert.Equal({"231|2026/01/05|3.3", "231|2026/01/06|4.0"}, e.Righe("231_G_12.txt"))
            e.Esegui(richiesta, "Funzione=13")
            Assert.Equal({"231|2026/01/05|1.5", "231|2026/01/06|4.0"}, e.Righe("231_G_13.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Originali_LaVersioneInseritaPerPrima()
        Using e As New Estrazione(Estrazione.Dati("Originali.sql"))
            e.Esegui({"O|241|2026-01-05 10:00|2026-01-05 11:00"})
            Assert.Equal({"241|2026-01-05 10:00:00.000|3.3", "241|2026-01-05 10:10:00.000|3.4"}, e.Righe("241_O_1.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub RiempiBuchi_ScriveGliSlotMancanti()
        Using e As New Estrazione(Estrazione.Dati("TempoReale.sql", "Orari.sql"))
            e.Esegui({"R|211|2026-01-05 10:00|2026-01-05 10:30", "G|231|2026-01-05|2026-01-07"}, "RiempiBuchi=S")
            Assert.Equal({"211|2026-01-05 10:00:00.000|1.3", "211|2026-01-05 10:10:00.000|-999", "211|2026-01-05 10:20:00.000|-999",
                          "211|2026-01-05 10:30:00.000|-999"}, e.Righe("211_R_4.txt"))
            Assert.Equal({"231|2026/01/05|7.3", "231|2026/01/06|6.0", "231|2026/01/07|-999"}, e.Righe("231_G_0.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Invalidi_ConStatoEValoreProprioODiRiempimento()
        Using e As New Estrazione(Estrazione.Dati("Misure.sql"))
            Dim richiesta = {"M|201|2026-01-05 10:00|2026-01-05 11:00"}
            e.Esegui(richiesta, "Invalidi=S", "StatoDato=S", "ValoreInvalido=S")
            Assert.Equal({"201|2026-01-05 10:00:00.000|12|0", "201|2026-01-05 10:05:00.000|4|0", "201|2026-01-05 10:15:00.000|8|-1"}, e.Righe("201_M_0.txt"))
            e.Esegui(richiesta, "Invalidi=S", "StatoDato=S", "ValoreRiempiBuchi=-5")
            Assert.Equal("201|2026-01-05 10:15:00.000|-5|-1", e.Righe("201_M_0.txt").Last())
        End Using
    End Sub

    <Fact>
    Public Sub MisuraPubblica_MoltiplicaPerIlFattoreDiConversione()
        Using e As New Estrazione(Estrazione.Dati("Misure.sql"))
            e.Esegui({"M|202|2026-01-05 10:00|2026-01-05 11:00"}, "MisuraPubblica=S")
            Assert.Equal({"202|2026-01-05 10:00:00.000|6.228"}, e.Righe("202_M_0.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub AreaDiMemoria_UnaDataRecenteLeggeLAreaUno()
        Dim recente = Now.AddMinutes(-30).ToString("yyyy-MM-dd HH:mm:00")
        ' Each sensor has area 1 rows in Misure and area 4 rows in Orari.
        Using e As New Estrazione(Estrazione.Dati("Misure.sql") &
                "INSERT INTO LegameSensorePerArea VALUES (201, 1, 'REM_Dati', 'Misure'), (202, 1, 'REM_Dati', 'Misure');" &
                "UPDATE LegameSensorePerArea SET NomeDB = 'REM_DatiOrari', NomeTabella = 'Orari' WHERE IdAreaMem = 4;" &
                "INSERT INTO REM_DatiOrari.Orari VALUES (202, 1, 1, 5, '2026-01-05 10:00:00', 4, 0, NULL);" &
                "INSERT INTO REM_Dati.Misure VALUES (201, 1, 1, 5, '" & recente & "', 1, 0, NULL);")
            e.Esegui({"M|201|" & Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm") & "|" & Now.ToString("yyyy-MM-dd HH:mm:ss"),
                      "M|202|2026-01-05 10:00|2026-01-05 11:00"})
            Assert.Equal({"201|" & recente & ".000|1"}, e.Righe("201_M_0.txt"))
            Assert.Equal({"202|2026-01-05 10:00:00.000|4.000"}, e.Righe("202_M_0.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Richieste_OgniFileTxtOppureSoloQuelloIndicato()
        Using e As New Estrazione(Estrazione.Dati("Misure.sql"))
            e.ScriviRichieste("a.txt", {"M|201|2026-01-05 10:00|2026-01-05 11:00"})
            ' 999 is not in the registry; 202 has no rows in the range.
            e.ScriviRichieste("b.txt", {"M|999|2026-01-05 10:00|2026-01-05 11:00", "M|202|2026-01-06 10:00|2026-01-06 11:00"})
            e.Esegui(Nothing)
            Assert.Equal({"201_M_0.txt", "202_M_0.txt", "Richiesta.end"}, e.Uscite())
            Assert.Empty(e.Righe("202_M_0.txt"))
            e.Esegui(Nothing, "NomeFileRic=b.txt")
            Assert.Equal({"202_M_0.txt", "Richiesta.end"}, e.Uscite())
        End Using
    End Sub

    <Fact>
    Public Sub Errori_TerminanoConUnaRigaDiLogESenzaUscite()
        Using e As New Estrazione(Estrazione.Dati("Misure.sql") & "INSERT INTO EstrattoreProfondoVersioni VALUES ('3.7.0', '2026-12-01 00:00:00');")
            Dim richiesta = {"M|201|2026-01-05 10:00|2026-01-05 11:00"}
            e.Esegui(richiesta)
            Assert.Contains("E' disponibile una nuova versione dell'applicativo", e.Log())
            Assert.Empty(e.Uscite())
            e.Esegui(richiesta, "StatoDato=N", "ValoreInvalido=S")
            Assert.Contains("Errore in configurazione: richiesti i valori dei dati invalidi ma senza colonna di stato", e.Log())
            Assert.Empty(e.Uscite())
            Dim config = Path.Combine(e.Cartella, "EstrazioneDati.exe.config")
            File.WriteAllText(config, File.ReadAllText(config).Replace("Parametri.xml", "Mancante.xml"))
            e.Esegui(richiesta)
            Assert.Contains("File di configurazione Mancante.xml mancante.", e.Log())
            Assert.Empty(e.Uscite())
        End Using
    End Sub

End Class
