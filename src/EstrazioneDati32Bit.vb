' Exports sensor readings from SQL Server databases into tab-separated text files, one request
' line at a time. LeggiImpostazioni fills the module fields from the application settings and an
' XML parameter file, and must run before anything that logs or connects, because ScriviLog and
' every Open function use what it reads. Esporta picks the request files and hands each one to
' LetturaParametri. LetturaParametri opens the four connections and passes each tab-split line to
' RecuperaDati, which looks up in the registry database where the sensor's readings live, counts
' them and writes the output file. Esporta writes the Richiesta.end marker only after the requests
' are processed, and VerificaVersione separately stops the program when the newest release
' recorded in the database differs from VERSIONE.
#Region "Imports"

Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Configuration

#End Region

Module EstrazioneDati32Bit

#Region "Variabili globali"

    ''' <summary>
    ''' Folder holding the request files, folder receiving the output files and the marker, and an
    ''' optional single request file name, taken from the DirIn, DirOut and NomeFileRic parameters
    ''' of the XML file.
    ''' </summary>
    Private sDirIn, sDirOut, sFileParametri As String
    ''' <summary>
    ''' Written in place of a value that is missing or rejected; it stays 0 when ValoreRiempiBuchi
    ''' is empty, and it is converted from that text with the current culture.
    ''' </summary>
    Private fValoreBuchi As Single
    ''' <summary>
    ''' With sStatoDato "S" each output row gets a trailing Stato column; with sValoreDatoInvalido
    ''' "S" a row with a negative status keeps its real value instead of the fill value.
    ''' </summary>
    Private sStatoDato, sValoreDatoInvalido, sSerieOriginale As String
    ''' <summary>
    ''' Parsed from the Funzione parameter. Zero means operators 1 and 4 in the registry lookups,
    ''' and any other value is used as the operator id itself. It also names the M and G output
    ''' files, and 12 or 13 turn G output into a daily maximum or minimum.
    ''' </summary>
    Private nIdFunzione As Integer
    ''' <summary>
    ''' Unless this is "S", the count and select queries keep only rows with Stato &gt;= 0;
    ''' LeggiImpostazioni sets "N" when the parameter is empty.
    ''' </summary>
    Private sDatiInvalidi As String
    Private sValoreRiempiBuchi As String
    ''' <summary>
    ''' When "S", each value query except the gap-filled M one multiplies the value by
    ''' REM_Anagrafica.dbo.cp_convFatt for the sensor before rounding.
    ''' </summary>
    Private sMisuraPubblica As String
    Private sFileLog As String
    ''' <summary>
    ''' VerificaVersione compares this for exact equality with the newest release in
    ''' EstrattoreProfondoVersioni.
    ''' </summary>
    Private VERSIONE As String = "3.6.0"


    ''' <summary>
    ''' "N" exports only stored rows. Any other value, "S" included, left-joins the readings onto
    ''' REM_Anagrafica..SerieTemporale so each selected timestamp gets a row, with -9999 and status
    ''' -2 where no reading exists. LeggiImpostazioni sets "N" when the parameter is empty.
    ''' </summary>
    Private RiempiBuchi As String

    ''' <summary>
    ''' Built by LeggiImpostazioni from four application settings, each with the catalog appended;
    ''' which server each one reaches depends only on the configuration.
    ''' </summary>
    Private msConnStringAnag As String
    Private msConnStringDati As String
    Private msConnStringDatiH As String
    Private msConnStringDatiO As String

    ''' <summary>
    ''' conAnag serves the registry lookups, conDati the M and R readings, conDatiH the H and G
    ''' readings and conDatiO the O readings. LetturaParametri opens them once per request file, and
    ''' every RecuperaDati call for that file shares them.
    ''' </summary>
    Private conAnag As SqlConnection
    Private conDati As SqlConnection
    Private conDatiH As SqlConnection
    Private conDatiO As SqlConnection

    ''' <summary>
    ''' When this is True after a request file is processed, LetturaParametri shows a message box
    ''' pointing to the log.
    ''' </summary>
    Private bErr As Boolean

    ''' <summary>
    ''' Path of the Richiesta.end marker in the output folder. Esporta deletes it before processing
    ''' and creates it again afterwards, so it is absent while requests are running.
    ''' </summary>
    Private sNomeFileFine As String

#End Region

#Region "Funzioni per connessione al DB"

    ''' <summary>
    ''' Closes and clears conDatiO and returns False on any error. That includes the case where no
    ''' connection object was ever created, because calling Close on Nothing throws and lands in the
    ''' Catch.
    ''' </summary>
    Private Function CloseConnDatiO() As Boolean
        CloseConnDatiO = True

        Try
            conDatiO.Close()
            conDatiO = Nothing

        Catch ex As Exception
            CloseConnDatiO = False

        End Try

    End Function

    ''' <summary>
    ''' Creates a new connection object on every call instead of reusing one. When Open fails it
    ''' logs and returns False, and conDatiO still refers to the unopened object until
    ''' CloseConnDatiO clears it.
    ''' </summary>
    Private Function OpenConnDatiO() As Boolean
        OpenConnDatiO = True

        Try
            conDatiO = New SqlConnection(msConnStringDatiO)
            conDatiO.Open()

        Catch ex As Exception
            ScriviLog("Fallita connessione al DB")
            OpenConnDatiO = False

        End Try

    End Function
    ''' <summary>
    ''' Same close pattern as CloseConnDatiO, for the connection that H and G requests read from.
    ''' </summary>
    Private Function CloseConnDatiH() As Boolean
        CloseConnDatiH = True

        Try
            conDatiH.Close()
            conDatiH = Nothing

        Catch ex As Exception
            CloseConnDatiH = False

        End Try

    End Function

    ''' <summary>
    ''' Same open pattern as OpenConnDatiO, for the connection that H and G requests read from.
    ''' </summary>
    Private Function OpenConnDatiH() As Boolean
        OpenConnDatiH = True

        Try
            conDatiH = New SqlConnection(msConnStringDatiH)
            conDatiH.Open()

        Catch ex As Exception
            ScriviLog("Fallita connessione al DB")
            OpenConnDatiH = False

        End Try

    End Function

    ''' <summary>
    ''' Same close pattern, for the connection that M and R requests read from.
    ''' </summary>
    Private Function CloseConnDati() As Boolean
        CloseConnDati = True

        Try
            conDati.Close()
            conDati = Nothing

        Catch ex As Exception
            CloseConnDati = False

        End Try

    End Function

    ''' <summary>
    ''' Same open pattern, for the connection that M and R requests read from.
    ''' </summary>
    Private Function OpenConnDati() As Boolean
        OpenConnDati = True

        Try
            conDati = New SqlConnection(msConnStringDati)
            conDati.Open()

        Catch ex As Exception
            ScriviLog("Fallita connessione al DB")
            OpenConnDati = False

        End Try

    End Function
    ''' <summary>
    ''' Opens the registry connection; its result is the only Open result that LetturaParametri
    ''' tests before processing a request file.
    ''' </summary>
    Private Function OpenConnAnag() As Boolean
        OpenConnAnag = True

        Try
            conAnag = New SqlConnection(msConnStringAnag)
            conAnag.Open()

        Catch ex As Exception
            ScriviLog("Fallita connessione al DB")
            OpenConnAnag = False

        End Try

    End Function

    ''' <summary>
    ''' Same close pattern, for the registry connection; it runs from the Finally blocks of
    ''' LetturaParametri and VerificaVersione.
    ''' </summary>
    Private Function CloseConnAnag() As Boolean
        CloseConnAnag = True

        Try
            conAnag.Close()
            conAnag = Nothing

        Catch ex As Exception
            CloseConnAnag = False

        End Try

    End Function

    Private Function CreaComando(ByVal sSQL As String, ByVal con As SqlConnection, ByVal sIdSensore As String, ByVal dPartenza As String, ByVal dArrivo As String) As SqlCommand
        Dim lCmd As New SqlCommand(sSQL, con)
        lCmd.Parameters.AddWithValue("@IdSensore", sIdSensore)
        lCmd.Parameters.AddWithValue("@DataPartenza", dPartenza)
        lCmd.Parameters.AddWithValue("@DataArrivo", dArrivo)
        Return lCmd
    End Function

#End Region

#Region "Versioning"

    ''' <summary>
    ''' Reads the Versione of the most recent row and ends the program with End unless it equals
    ''' VERSIONE exactly, so a database naming an older release stops it just as a newer one does. A
    ''' missing row, a failing query or a registry connection that did not open each log a message
    ''' and also end the program.
    ''' </summary>
    Public Sub VerificaVersione()
        Dim lSQLVers As String
        Dim lCmd As SqlCommand
        Dim lDr As SqlDataReader
        ' When several rows share the latest DataRilascio the subquery matches all of them, and
        ' only the first row the reader returns is compared.
        lSQLVers = "select Versione from EstrattoreProfondoVersioni where DataRilascio = (select max(DataRilascio) from  EstrattoreProfondoVersioni)"
        Try
            OpenConnAnag()
            Try
                lCmd = New SqlCommand(lSQLVers, conAnag)
                lDr = lCmd.ExecuteReader()
                If (lDr.Read()) Then
                    If (lDr("Versione") <> VERSIONE) Then
                        ScriviLog("E' disponibile una nuova versione dell'applicativo. E' obbligatorio installare la nuova versione!")
                        End
                    End If
                Else
                    ScriviLog("Versioning non presente: impossibile effettuare il confronto")
                    End
                End If
                lDr.Close()
                lCmd = Nothing
            Catch ex As Exception
                ScriviLog("Tavola di Versioning non presente: impossibile effettuare il confronto")
                End
            End Try
        Catch ex As Exception
            ScriviLog(ex.Message)
            End
        Finally
            CloseConnAnag()
        End Try
    End Sub

#End Region

#Region "Funzioni di accesso al DB ed estrazione dati"

    ''' <summary>
    ''' Handles one request line. Field 0 is the service letter (M, R, H, G or O, compared
    ''' case-insensitively), field 1 the sensor id, and fields 2 and 3 the start and end of the
    ''' range, which every query treats as inclusive. For each service it finds the sensor's
    ''' database and table in the registry, counts the matching readings, then deletes and rewrites
    ''' the output file. Any other letter does nothing. A line with fewer than four fields throws
    ''' here, and LetturaParametri logs that and drops the rest of the request file.
    ''' </summary>
    Private Sub RecuperaDati(ByVal Linea As String())

        Dim sServizio, sIdSensore As String

        Dim dPartenza, dArrivo As String

        Dim bExport As Boolean

        sServizio = Linea(0)

        sIdSensore = Linea(1)

        dPartenza = Linea(2)

        dArrivo = Linea(3)

#Region "Estrazione misure"

        ' M requests read period 5 only and have no Try of their own, so any database or file
        ' error here propagates to LetturaParametri.
        If UCase(sServizio) = "M" Then

            Dim Cmd As SqlCommand

            Dim Dr As SqlDataReader

            Dim Cmd2 As SqlCommand

            Dim Dr2 As SqlDataReader

            bExport = False

            Dim data As Date

            Dim AmbienteGestione As Integer

            data = dArrivo

            ' The end of the range picks the registry area. DateDiff counts whole hours with the
            ' fraction dropped, and Abs ignores the direction. An end 2 h 50 min before now gives
            ' 2 and area 1; an end 3 h before or 3 h after now gives 3 and area 4. An end value
            ' that cannot be read as a date throws in the assignment above.
            If Math.Abs(DateDiff(DateInterval.Hour, data, Now)) > 2 Then

                AmbienteGestione = 4

            Else

                AmbienteGestione = 1

            End If

            ' Joins the registry tables to find where the sensor's readings are stored for this
            ' area, restricted to operators 1 and 4 and period 5; when several rows match, only
            ' the first one read is used.
            Dim SQL_Sens = "select NomeDB, NomeTabella, idTipoSensore, Frequenza, C.idPeriodo, idOperatore, idFunzione, E.idTipoStazione"

            SQL_Sens = SQL_Sens & " from LegameSensorePerArea A, Sensori B,  ElencoPeriodi C, ElencoFunzioniPerSensore D, TranscodificaTipologia E  "

            SQL_Sens = SQL_Sens & " where A.idSensore=B.idSensore AND A.idSensore=D.idSensore AND C.idPeriodo=D.idPeriodo AND B.idTipoSensore=E.idTipologia "

            SQL_Sens = SQL_Sens & " AND IdAreaMem=" & AmbienteGestione

            SQL_Sens = SQL_Sens & "  and idOperatore in (1,4) and C.idPeriodo=5 "

            SQL_Sens = SQL_Sens & " and A.idSensore = @IdSensore"

            Dim sDB, sTabella, sIdperiodo, sIdOperatore, sIdFunzione, sFrequenza, sIdTipoSensore, sIdTipoStazione As String

            Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

            Dr2 = Cmd2.ExecuteReader

            If Dr2.Read Then

                sDB = Dr2("NomeDB")

                sTabella = Dr2("NomeTabella")

                ' Period and frequency are fixed at 5 and 1 here instead of being taken from the
                ' row.
                sIdperiodo = 5

                sIdOperatore = Dr2("idOperatore")

                sIdFunzione = Dr2("idFunzione")

                sFrequenza = 1

                sIdTipoSensore = Dr2("idTipoSensore")

                sIdTipoStazione = Dr2("idTipoStazione")

                bExport = True

            End If

            If bExport Then

                ' Shows the sensor being exported; DoEvents processes pending window messages so
                ' the form repaints during the long work that follows.
                frmEstrattore32Bit.txtSensore.Text = sIdSensore

                Application.DoEvents()

                Dim SQL As String = "select count(*) as NumDati"

                SQL = SQL & " from " & sDB & ".." & sTabella

                ' The count decides between writing readings and leaving an empty file, and it
                ' applies the same sensor, function, operator, period and range filters as the
                ' select below.
                SQL = SQL & " where idSensore=@IdSensore and idFunzione=" & sIdFunzione & " AND idOperatore=" & sIdOperatore & " AND idPeriodo=" & sIdperiodo

                SQL = SQL & " and Data between @DataPartenza AND @DataArrivo "

                If UCase(sDatiInvalidi) <> "S" Then SQL = SQL & " and Stato>= 0  "

                Cmd = CreaComando(SQL, conDati, sIdSensore, dPartenza, dArrivo)

                Dr = Cmd.ExecuteReader

                Dr.Read()

                Dim sFileOut As String
                ' Output is named sensor_service_Funzione, e.g. sensor 1234 with Funzione 0 gives
                ' 1234_M_0.txt in DirOut; a later request for the same sensor and service replaces
                ' it.
                sFileOut = sDirOut & "\" & sIdSensore & "_" & UCase(sServizio) & "_" & nIdFunzione & ".txt"

                ' The old file is removed even when no readings follow, and the empty-file branch
                ' below creates it again, so each request that gets this far leaves one fresh
                ' file.
                If File.Exists(sFileOut) Then File.Delete(sFileOut)

                If Dr("NumDati") > 0 Then

                    bExport = True

                Else

                    bExport = False

                End If

                Dr.Close()

                Cmd = Nothing

                If bExport Then

                    ' Scale for the decimal(18,n) conversion. The tests run in order and the first
                    ' match wins, so a sensor type 10 on station type 5 gets 6 decimals, not 0.
                    ' The type columns are compared as numbers. With 3 decimals a stored 3.14159
                    ' is written as 3.142.
                    Dim nDecimali As Integer

                    'Qui gestisco il caso delle misure , decidere come gestire

                    If sIdTipoSensore = 161 Or sIdTipoSensore = 162 Or sIdTipoSensore = 181 Or sIdTipoSensore = 182 Then

                        nDecimali = 3

                    ElseIf sIdTipoSensore = 164 Or sIdTipoSensore = 183 Then

                        nDecimali = 2

                    ElseIf sIdTipoStazione = 5 Then

                        nDecimali = 6 'aerosol pm10

                    ElseIf sIdTipoSensore = 10 Then

                        nDecimali = 0 'pluviometri

                    Else

                        nDecimali = 1

                    End If

                    ' There are two query shapes: stored rows only, or every SerieTemporale
                    ' timestamp in the range left-joined with the stored rows. Both return the
                    ' timestamp as style 121 text (yyyy-mm-dd hh:mi:ss.mmm), the rounded value
                    ' with -9999 for null, and Stato with -2 for null.
                    If RiempiBuchi = "N" Then

                        SQL = "select distinct convert(varchar, Data, 121) as data, "

                        If sMisuraPubblica = "S" Then

                            SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"
                        Else
                            SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                        End If
                        SQL = SQL & " from " & sDB & ".." & sTabella

                        SQL = SQL & " where idSensore=@IdSensore and idFunzione=" & sIdFunzione & " AND idOperatore=" & sIdOperatore & " and idPeriodo=5 "

                        SQL = SQL & " and Data between @DataPartenza AND @DataArrivo "

                        If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                        SQL = SQL & " order by data"

                    Else

                        ' This gap-filled shape takes the raw value whatever MisuraPubblica holds.
                        SQL = "select distinct convert(varchar, A.Data, 121) as data, isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"

                        SQL = SQL & " from ( "

                        SQL = SQL & " select Data from REM_Anagrafica..SerieTemporale where Data between @DataPartenza AND @DataArrivo "

                        ' Any whole minute modulo 1 is 0, so every SerieTemporale timestamp in the
                        ' range is kept.
                        SQL = SQL & " AND datepart(minute,data) % 1 = 0 ) as A left join "

                        SQL = SQL & " ( select Data, Valore, Stato from " & sDB & ".." & sTabella

                        SQL = SQL & " where idSensore=@IdSensore and idFunzione=" & sIdFunzione & " AND idOperatore=" & sIdOperatore & " and idPeriodo=5 "

                        SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo "

                        If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                        SQL = SQL & " ) as B on A.Data=B.data "

                        SQL = SQL & " order by 1"

                    End If

                    Cmd = CreaComando(SQL, conDati, sIdSensore, dPartenza, dArrivo)

                    Dr = Cmd.ExecuteReader

                    Dim Riga As String

                    Riga = ""

                    Dim objSW As StreamWriter

                    ' The writer is opened in append mode, but the file was deleted above, so it
                    ' starts empty.
                    objSW = New StreamWriter(sFileOut, True)


                    Do While Dr.Read

                        ' Row layout: sensor id, tab, timestamp, tab, value, then a tab and Stato
                        ' when StatoDato is "S".
                        Riga = sIdSensore & vbTab & Dr("data")

                        ' A -9999 value is written as the fill value, whether the isnull produced
                        ' it for a missing reading or it was stored that way. Replacing the comma
                        ' with a dot keeps the number independent of a culture that uses a decimal
                        ' comma, e.g. -99,5 becomes -99.5.
                        If Dr("Valore") = -9999 Then

                            Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                        ElseIf Dr("Stato") >= 0 Then

                            Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                        Else

                            ' Rows with a negative status pass the query filters only when
                            ' Invalidi is "S". With ValoreInvalido "S" they keep their value;
                            ' otherwise the fill value replaces it. Example: value 12.5 with Stato
                            ' -1 and ValoreInvalido "N" is written as fValoreBuchi.
                            If sValoreDatoInvalido = "S" Then

                                Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                            Else

                                Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                            End If

                        End If

                        If sStatoDato = "S" Then Riga = Riga & vbTab & Dr("Stato")

                        objSW.WriteLine(Riga)

                    Loop

                    objSW.Close()

                    objSW = Nothing

                    Dr.Close()

                    Cmd = Nothing

                Else

                    ' With no matching readings an empty file replaces the deleted one.
                    File.Create(sFileOut).Close()

                End If

            End If

            ' The registry reader stays open during the data queries, which works because those
            ' run on conDati. It must be closed before the next request reuses conAnag, since a
            ' connection allows one open reader unless its connection string enables multiple
            ' active result sets.
            Dr2.Close()

            Cmd2 = Nothing

        End If

#End Region

#Region "Estrazione rilevati puntuali tempo reale"

        ' R requests look the sensor up in up to three attempts and stop at the first that returns
        ' a row. Everything after the area choice is inside a Try, so a failing sensor is logged
        ' and the next line still runs.
        If UCase(sServizio) = "R" Then

            Dim Cmd As SqlCommand

            Dim Dr As SqlDataReader

            Dim Cmd2 As SqlCommand

            Dim Dr2 As SqlDataReader

            Dim data As Date

            Dim AmbienteGestione As Integer

            data = dArrivo

            If Math.Abs(DateDiff(DateInterval.Hour, data, Now)) > 2 Then

                AmbienteGestione = 4

            Else

                AmbienteGestione = 1

            End If

            Dim SQL_Sens = "select NomeDB, NomeTabella, idTipoSensore, Frequenza, C.idPeriodo, idOperatore, idFunzione, E.idTipoStazione"

            SQL_Sens = SQL_Sens & " from LegameSensorePerArea A, Sensori B,  ElencoPeriodi C, ElencoFunzioniPerSensore D, TranscodificaTipologia E  "

            ' This first attempt also requires the period whose DurataMinuti equals the sensor's
            ' Frequenza, so the period comes from the registry instead of being fixed.
            SQL_Sens = SQL_Sens & " where A.idSensore=B.idSensore AND A.idSensore=D.idSensore AND B.Frequenza=C.DurataMinuti AND C.idPeriodo=D.idPeriodo AND B.idTipoSensore=E.idTipologia "

            SQL_Sens = SQL_Sens & " AND IdAreaMem=" & AmbienteGestione

            ' Funzione 0 means operators 1 and 4; any other value is used directly as the operator
            ' id, e.g. Funzione 3 gives idOperatore = 3.
            If nIdFunzione = 0 Then

                SQL_Sens = SQL_Sens & "  and idOperatore in (1,4) "

            Else

                SQL_Sens = SQL_Sens & "  and idOperatore = " & nIdFunzione

            End If

            SQL_Sens = SQL_Sens & " and A.idSensore = @IdSensore"

            Dim sDB, sTabella, sIdperiodo, sIdOperatore, sIdFunzione, sFrequenza, sIdTipoSensore, sIdTipoStazione As String

            Dim objSW As StreamWriter = Nothing

            'qui cerco il sensore/funzione sulle "real time"

            Try

                Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

                Dr2 = Cmd2.ExecuteReader

                If Dr2.Read Then

                    sDB = Dr2("NomeDB")

                    sTabella = Dr2("NomeTabella")

                    sIdperiodo = Dr2("idPeriodo")

                    sIdOperatore = Dr2("idOperatore")

                    sIdFunzione = Dr2("idFunzione")

                    sFrequenza = Dr2("Frequenza")

                    sIdTipoSensore = Dr2("idTipoSensore")

                    sIdTipoStazione = Dr2("idTipoStazione")

                    bExport = True

                Else

                    'qui provo a vedere se ci sono dati con operatore 3 e funzione 1

                    SQL_Sens = "select NomeDB, NomeTabella, idTipoSensore, Frequenza, C.idPeriodo, idOperatore, idFunzione, E.idTipoStazione "

                    ' Second attempt: operator 3 and function 1, still with the frequency-matched
                    ' period, whatever Funzione holds.
                    SQL_Sens = SQL_Sens & " from LegameSensorePerArea A, Sensori B,  ElencoPeriodi C, ElencoFunzioniPerSensore D, TranscodificaTipologia E "

                    SQL_Sens = SQL_Sens & " where A.idSensore=B.idSensore AND A.idSensore=D.idSensore AND B.Frequenza=C.DurataMinuti AND C.idPeriodo=D.idPeriodo AND B.idTipoSensore=E.idTipologia"

                    SQL_Sens = SQL_Sens & " AND IdAreaMem=" & AmbienteGestione

                    SQL_Sens = SQL_Sens & " and idOperatore =3 and idFunzione=1 and A.idSensore = @IdSensore"

                    ' The first reader must be closed before another command runs on conAnag,
                    ' since a connection allows one open reader unless multiple active result sets
                    ' are enabled.
                    Dr2.Close()

                    Cmd2 = Nothing

                    Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

                    Dr2 = Cmd2.ExecuteReader

                    If Dr2.Read Then

                        sDB = Dr2("NomeDB")

                        sTabella = Dr2("NomeTabella")

                        sIdperiodo = Dr2("idPeriodo")

                        sIdOperatore = Dr2("idOperatore")

                        sIdFunzione = Dr2("idFunzione")

                        sFrequenza = Dr2("Frequenza")

                        sIdTipoSensore = Dr2("idTipoSensore")

                        sIdTipoStazione = Dr2("idTipoStazione")

                        bExport = True

                    Else

                        ' Third attempt: the Funzione-based operator filter again but without
                        ' matching frequency to period, so any period linked to the sensor can
                        ' match and the first row wins.
                        SQL_Sens = "select NomeDB, NomeTabella, idTipoSensore, Frequenza, C.idPeriodo, idOperatore, idFunzione, E.idTipoStazione"

                        SQL_Sens = SQL_Sens & " from LegameSensorePerArea A, Sensori B,  ElencoPeriodi C, ElencoFunzioniPerSensore D, TranscodificaTipologia E  "

                        SQL_Sens = SQL_Sens & " where A.idSensore=B.idSensore AND A.idSensore=D.idSensore AND C.idPeriodo=D.idPeriodo AND B.idTipoSensore=E.idTipologia "

                        SQL_Sens = SQL_Sens & " AND IdAreaMem=" & AmbienteGestione

                        If nIdFunzione = 0 Then

                            SQL_Sens = SQL_Sens & "  and idOperatore in (1,4) "

                        Else

                            SQL_Sens = SQL_Sens & "  and idOperatore = " & nIdFunzione

                        End If

                        SQL_Sens = SQL_Sens & " and A.idSensore = @IdSensore"

                        Dr2.Close()

                        Cmd2 = Nothing

                        Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

                        Dr2 = Cmd2.ExecuteReader

                        If Dr2.Read Then

                            sDB = Dr2("NomeDB")

                            sTabella = Dr2("NomeTabella")

                            sIdperiodo = Dr2("idPeriodo")

                            sIdOperatore = Dr2("idOperatore")

                            sIdFunzione = Dr2("idFunzione")

                            sFrequenza = Dr2("Frequenza")

                            sIdTipoSensore = Dr2("idTipoSensore")

                            sIdTipoStazione = Dr2("idTipoStazione")

                            bExport = True

                            ' The gap-filled query takes minutes modulo Frequenza, and a zero
                            ' divisor makes SQL Server raise a divide-by-zero error, so such a
                            ' sensor is skipped when filling is on.
                            If sFrequenza = 0 And UCase(RiempiBuchi) = "S" Then bExport = False

                        Else

                            ' Logs the last registry query tried; no file is written or deleted
                            ' for this line.
                            ScriviLog(" Errore: " & SQL_Sens)

                            bExport = False

                        End If

                    End If

                End If

                If bExport Then

                    frmEstrattore32Bit.txtSensore.Text = sIdSensore

                    Application.DoEvents()

                    Dim SQL As String

                    ' Sensor type 2 does not use the registry function. It takes function 1, or
                    ' function 3 with period 1, and with Funzione 0 it forces operator 4 instead
                    ' of the one found.
                    If sIdTipoSensore = 2 Then

                        'Annotometro

                        SQL = "select count(*) as NumDati"

                        SQL = SQL & " from " & sDB & ".." & sTabella

                        If nIdFunzione = 0 Then

                            SQL = SQL & " where idSensore=@IdSensore and idOperatore=4 AND ((idFunzione=1) OR (idFunzione=3 AND idPeriodo =1) )"

                        Else

                            SQL = SQL & " where idSensore=@IdSensore and idOperatore=" & sIdOperatore & " AND ((idFunzione=1) OR (idFunzione=3 AND idPeriodo =1) )"

                        End If

                    Else

                        SQL = "select count(*) as NumDati"

                        SQL = SQL & " from " & sDB & ".." & sTabella

                        SQL = SQL & " where idSensore=@IdSensore and idFunzione=" & sIdFunzione & " AND idOperatore=" & sIdOperatore

                    End If

                    SQL = SQL & " and Data between @DataPartenza AND @DataArrivo "

                    If UCase(sDatiInvalidi) <> "S" Then SQL = SQL & " and Stato>= 0  "

                    Cmd = CreaComando(SQL, conDati, sIdSensore, dPartenza, dArrivo)

                    Dr = Cmd.ExecuteReader

                    Dr.Read()

                    Dim sFileOut As String

                    ' Unlike M, the file name uses the operator found in the registry, so a
                    ' request matched by the second attempt writes sensor_R_3.txt.
                    sFileOut = sDirOut & "\" & sIdSensore & "_" & UCase(sServizio) & "_" & sIdOperatore & ".txt"

                    If File.Exists(sFileOut) Then File.Delete(sFileOut)

                    If Dr("NumDati") > 0 Then

                        bExport = True

                    Else

                        bExport = False

                    End If

                    Dr.Close()

                    Cmd = Nothing

                    If bExport Then

                        Dim nDecimali As Integer

                        'Qui gestisco il caso delle misure , decidere come gestire

                        If sIdTipoSensore = 161 Or sIdTipoSensore = 162 Or sIdTipoSensore = 181 Or sIdTipoSensore = 182 Then

                            nDecimali = 3

                        ElseIf sIdTipoSensore = 164 Or sIdTipoSensore = 183 Then

                            nDecimali = 2

                        ElseIf sIdTipoStazione = 5 Then

                            nDecimali = 6 'aerosol pm10

                        ElseIf sIdTipoSensore = 10 Then

                            nDecimali = 0 'pluviometri

                        Else

                            nDecimali = 1

                        End If

                        ' The four query shapes differ in filling and in the type 2 function rule.
                        ' All of them share the style 121 timestamp, the rounding to nDecimali and
                        ' the -9999 and -2 null markers.
                        If RiempiBuchi = "N" Then

                            If sIdTipoSensore = 2 Then

                                'Annotometro

                                SQL = "select distinct convert(varchar, Data, 121) as data, "

                                If sMisuraPubblica = "S" Then

                                    SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"
                                Else
                                    SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                                End If

                                SQL = SQL & " from " & sDB & ".." & sTabella

                                If nIdFunzione = 0 Then

                                    SQL = SQL & " where idSensore=@IdSensore and idOperatore=4 and idperiodo=" & sIdperiodo & " AND ((idFunzione=1) OR (idFunzione=3 AND idPeriodo =1) )"

                                Else

                                    SQL = SQL & " where idSensore=@IdSensore and idOperatore=" & sIdOperatore & " and idperiodo=" & sIdperiodo & " AND ((idFunzione=1) OR (idFunzione=3 AND idPeriodo =1) )"

                                End If

                                SQL = SQL & " and Data between @DataPartenza AND @DataArrivo "

                                If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                                SQL = SQL & " order by data"

                            Else

                                SQL = "select distinct convert(varchar, Data, 121) as data, "

                                If sMisuraPubblica = "S" Then

                                    SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"

                                Else
                                    SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                                End If

                                SQL = SQL & " from " & sDB & ".." & sTabella

                                SQL = SQL & " where idSensore=@IdSensore and idFunzione=" & sIdFunzione & " AND idOperatore=" & sIdOperatore

                                SQL = SQL & " and Data between @DataPartenza AND @DataArrivo "

                                If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                                SQL = SQL & " order by data"

                            End If

                        Else

                            If sIdTipoSensore = 2 Then

                                'Annotometro

                                SQL = "select distinct convert(varchar, A.Data, 121) as data, "

                                If sMisuraPubblica = "S" Then

                                    SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"

                                Else
                                    SQL = SQL & "isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                                End If

                                SQL = SQL & " from ( "

                                SQL = SQL & " select Data from REM_Anagrafica..SerieTemporale where Data between @DataPartenza AND @DataArrivo "

                                ' Only timestamps whose minute is a multiple of Frequenza are
                                ' kept: Frequenza 15 keeps minutes 0, 15, 30 and 45, and Frequenza
                                ' 10 keeps 0, 10, 20, 30, 40 and 50.
                                SQL = SQL & " AND datepart(minute,data) % " & sFrequenza & "= 0 ) as A left join "

                                SQL = SQL & " ( select Data, Valore, Stato from " & sDB & ".." & sTabella

                                If nIdFunzione = 0 Then

                                    SQL = SQL & " where idSensore=@IdSensore and idOperatore=4 and idperiodo=" & sIdperiodo & " AND ((idFunzione=1) OR (idFunzione=3 AND idPeriodo =1) )"

                                Else

                                    SQL = SQL & " where idSensore=@IdSensore and idOperatore=" & sIdOperatore & " and idperiodo=" & sIdperiodo & " AND ((idFunzione=1) OR (idFunzione=3 AND idPeriodo =1) )"

                                End If

                                SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo "

                                If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                                SQL = SQL & " ) as B on A.Data=B.data "

                                SQL = SQL & " order by 1"

                            Else

                                SQL = "select distinct convert(varchar, A.Data, 121) as data, "

                                If sMisuraPubblica = "S" Then

                                    SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"

                                Else
                                    SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                                End If

                                SQL = SQL & " from ( "

                                SQL = SQL & " select Data from REM_Anagrafica..SerieTemporale where Data between @DataPartenza AND @DataArrivo "

                                SQL = SQL & " AND datepart(minute,data) % " & sFrequenza & "= 0 ) as A left join "

                                SQL = SQL & " ( select Data, Valore, Stato from " & sDB & ".." & sTabella

                                SQL = SQL & " where idSensore=@IdSensore and idFunzione=" & sIdFunzione & " AND idOperatore=" & sIdOperatore

                                SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo "

                                If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                                SQL = SQL & " ) as B on A.Data=B.data "

                                SQL = SQL & " order by 1"

                            End If

                        End If

                        Cmd = CreaComando(SQL, conDati, sIdSensore, dPartenza, dArrivo)

                        Dr = Cmd.ExecuteReader

                        Dim Riga As String

                        Riga = ""

                        objSW = New StreamWriter(sFileOut, True)


                        Do While Dr.Read

                            Riga = sIdSensore & vbTab & Dr("data")

                            If Dr("Valore") = -9999 Then

                                Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                            ElseIf Dr("Stato") >= 0 Then

                                Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                            Else

                                If sValoreDatoInvalido = "S" Then

                                    Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                                Else

                                    Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                                End If

                            End If

                            If sStatoDato = "S" Then Riga = Riga & vbTab & Dr("Stato")

                            objSW.WriteLine(Riga)

                        Loop

                        objSW.Close()

                        objSW = Nothing

                        Dr.Close()

                        Cmd = Nothing

                    Else

                        File.Create(sFileOut).Close()

                    End If

                End If

                ' This is reached only when no error occurred; after an error the Catch below
                ' closes this reader instead.
                Dr2.Close()

                Cmd2 = Nothing

            Catch db_er As Exception

                ScriviLog(db_er.Message)

                ' Whatever the error left open is closed, so that the next requests can use the
                ' connections and the output file.
                If objSW IsNot Nothing Then objSW.Close()

                If Dr IsNot Nothing Then Dr.Close()

                If Dr2 IsNot Nothing Then Dr2.Close()

            End Try

        End If

#End Region

#Region "Estrazione orari e giornalieri"

        ' H and G both read from conDatiH with registry area 4 fixed, so unlike M and R the date
        ' range does not choose the area.
        If UCase(sServizio) = "H" Or UCase(sServizio) = "G" Then

            Dim Cmd As SqlCommand

            Dim Dr As SqlDataReader

            Dim Cmd2 As SqlCommand

            Dim Dr2 As SqlDataReader

            Select Case UCase(sServizio)

                Case "G"

                    ' G keeps only the first ten characters of each bound, which drops any time
                    ' part so the range covers whole days; this holds only when the values start
                    ' with the date.
                    dPartenza = Left(dPartenza, 10)

                    dArrivo = Left(dArrivo, 10)

                    ' G lookup: operators 1 and 4 and no ElencoPeriodi join; the period is picked
                    ' below.
                    Dim SQL_Sens = "select NomeDB, NomeTabella, idTipoSensore, Frequenza, D.idPeriodo, idOperatore, idFunzione, E.idTipoStazione "

                    SQL_Sens = SQL_Sens & " from LegameSensorePerArea A, Sensori B,  ElencoFunzioniPerSensore D, TranscodificaTipologia E  "

                    SQL_Sens = SQL_Sens & " where A.idSensore=B.idSensore AND A.idSensore=D.idSensore  AND B.idTipoSensore=E.idTipologia "

                    SQL_Sens = SQL_Sens & " AND IdAreaMem=4  "

                    SQL_Sens = SQL_Sens & "  and idOperatore in (1,4) "

                    SQL_Sens = SQL_Sens & " and A.idSensore = @IdSensore"

                    ' Inside the G case the service test never holds, so Funzione 12 or 13 selects
                    ' the period 3 rows, which are later reduced to a daily maximum or minimum,
                    ' and any other Funzione selects the period 4 rows directly.
                    If UCase(sServizio) = "H" Or nIdFunzione = 12 Or nIdFunzione = 13 Then

                        SQL_Sens = SQL_Sens & " and D.idPeriodo=3 "

                    Else

                        SQL_Sens = SQL_Sens & " and D.idPeriodo=4 "

                    End If

                    Dim sDB As String, sTabella As String, sIdperiodo As String, sIdOperatore As String, sIdFunzione As String, sFrequenza As String, sIdTipoSensore As String, sIdTipoStazione As String

                    Dim objSW As StreamWriter = Nothing

                    Try

                        Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

                        Dr2 = Cmd2.ExecuteReader

                        If Dr2.Read Then

                            sDB = Dr2("NomeDB")

                            sTabella = Dr2("NomeTabella")

                            sIdperiodo = Dr2("idPeriodo")

                            ' The data queries use Funzione itself as the operator, except for 0,
                            ' 12 and 13, which use the registry's operator; e.g. Funzione 4
                            ' queries idOperatore 4 whatever the registry row says.
                            sIdOperatore = nIdFunzione

                            If nIdFunzione = 12 Or nIdFunzione = 13 Or nIdFunzione = 0 Then sIdOperatore = Dr2("idOperatore")

                            sIdFunzione = Dr2("idFunzione")

                            sFrequenza = Dr2("Frequenza")

                            sIdTipoSensore = Dr2("idTipoSensore")

                            sIdTipoStazione = Dr2("idTipoStazione")

                            frmEstrattore32Bit.txtSensore.Text = sIdSensore

                            Application.DoEvents()

                            Dim SQL As String = "select count(*) as NumDati"

                            SQL = SQL & " from " & sDB & ".." & sTabella

                            ' The count filters by operator and period only, with no function
                            ' filter.
                            SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore

                            SQL = SQL & " AND idPeriodo=" & sIdperiodo & " and Data between @DataPartenza AND @DataArrivo "

                            If UCase(sDatiInvalidi) <> "S" Then SQL = SQL & " and Stato>= 0  "

                            Cmd = CreaComando(SQL, conDatiH, sIdSensore, dPartenza, dArrivo)

                            Dr = Cmd.ExecuteReader

                            Dr.Read()

                            Dim sFileOut As String
                            ' Named with Funzione, like M, e.g. 1234_G_12.txt for daily maxima.
                            sFileOut = sDirOut & "\" & sIdSensore & "_" & UCase(sServizio) & "_" & nIdFunzione & ".txt"

                            If File.Exists(sFileOut) Then File.Delete(sFileOut)

                            If Dr("NumDati") > 0 Then

                                bExport = True

                            Else

                                bExport = False

                            End If

                            Dr.Close()

                            Cmd = Nothing

                            Dr = Nothing

                            If bExport Then

                                Dim nDecimali As Integer

                                'Qui gestisco il caso delle misure , decidere come gestire

                                If sIdTipoSensore = 161 Or sIdTipoSensore = 162 Or sIdTipoSensore = 181 Or sIdTipoSensore = 182 Then

                                    nDecimali = 3

                                ElseIf sIdTipoSensore = 164 Or sIdTipoSensore = 183 Then

                                    nDecimali = 2

                                ElseIf sIdTipoStazione = 5 Then

                                    nDecimali = 6 'aerosol pm10

                                ElseIf sIdTipoSensore = 10 Then

                                    nDecimali = 0 'pluviometri

                                Else

                                    nDecimali = 1

                                End If


                                ' Without filling, Funzione 12 or 13 takes the max or min over all
                                ' rows of each calendar day through a window partitioned on the
                                ' style 111 date (yyyy/mm/dd), and distinct collapses the day's
                                ' rows; any other Funzione writes each row's own value. Funzione
                                ' 12 and 13 use decimal(15,n), the others decimal(18,n).
                                If RiempiBuchi = "N" Then

                                    If nIdFunzione = 12 Then

                                        If sMisuraPubblica = "S" Then

                                            SQL = "select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal(15," & nDecimali & "), max (A1.valore * REM_Anagrafica.dbo.cp_convFatt(@IdSensore)) over(partition by convert(varchar,Data,111))), -9999) as Valore, "

                                        Else
                                            SQL = "select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal(15," & nDecimali & "), max (A1.valore) over(partition by convert(varchar,Data,111))), -9999) as Valore, "
                                        End If

                                    ElseIf nIdFunzione = 13 Then

                                        If sMisuraPubblica = "S" Then

                                            SQL = "select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal(15," & nDecimali & "), min(A1.valore * REM_Anagrafica.dbo.cp_convFatt(@IdSensore)) over(partition by convert(varchar,Data,111))), -9999) as Valore, "

                                        Else
                                            SQL = "select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal(15," & nDecimali & "), min(A1.valore) over(partition by convert(varchar,Data,111))), -9999) as Valore, "
                                        End If

                                    Else

                                        SQL = "select A1.idSensore, convert(varchar,Data,111)  as Data,"

                                        If sMisuraPubblica = "S" Then

                                            SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), A1.Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, "

                                        Else
                                            SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, "
                                        End If

                                    End If

                                    SQL = SQL & " isnull(Stato,-2) as Stato "

                                    SQL = SQL & " from " & sDB & ".." & sTabella & " A1 "

                                    SQL = SQL & " left join REM_Anagrafica..ElencoStatiValore B " & _
                                                " on A1.Stato =B.ValoreStato "


                                    SQL = SQL & " where A1.idSensore=@IdSensore and A1.Data >= @DataPartenza and A1.Data <=@DataArrivo"

                                    SQL = SQL & " AND idOperatore in (" & sIdOperatore & ") "

                                    SQL = SQL & " AND idPeriodo=" & sIdperiodo & " "

                                    If sDatiInvalidi <> "S" Then SQL = SQL & " AND A1.Stato>=0 "

                                    ' Group by is added whenever Funzione is not 12. For 13 the
                                    ' test is True, since 13 <> 12; for 12 both parts are False.
                                    If nIdFunzione <> 12 Or nIdFunzione = 13 Then SQL = SQL & " group by convert(varchar,Data,111) , A1.idSensore, Stato , A1.Valore "

                                    SQL = SQL & " order by data  "

                                Else

                                    ' Filling for G takes every SerieTemporale timestamp at
                                    ' midnight in the range and left-joins it on the date with the
                                    ' same per-day selection, so a day without readings comes out
                                    ' with the sensor id from the parameter, -9999 and status -2.
                                    SQL = "Select isnull(IdSensore,@IdSensore) IdSensore, convert(varchar,A.Data,111) Data,"

                                    SQL = SQL & " isnull(Valore,-9999) Valore,"

                                    SQL = SQL & " isnull(Stato,-2) as Stato "

                                    ' (hours*60 + minutes) modulo 1440 is 0 only at 00:00; 06:30
                                    ' gives 390 and is dropped, which leaves one row per day.
                                    SQL = SQL & " from ( Select Data from REM_Anagrafica..SerieTemporale where data >= @DataPartenza and Data <=@DataArrivo  and (datepart(hh,Data)*60+ datepart(mi,Data)) % 1440=0 ) as A "

                                    SQL = SQL & " Left Join ( "

                                    If nIdFunzione = 12 Then

                                        If sMisuraPubblica = "S" Then

                                            SQL = SQL & "  select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal (18, " & nDecimali & "),  max(Valore*REM_Anagrafica.dbo.cp_convFatt(@IdSensore)) over(partition by convert(varchar,Data,111))) , -9999) as Valore,"

                                        Else
                                            SQL = SQL & "  select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal (18, " & nDecimali & "),  max(Valore) over(partition by convert(varchar,Data,111))), -9999) as Valore,"
                                        End If

                                    ElseIf nIdFunzione = 13 Then

                                        If sMisuraPubblica = "S" Then
                                            SQL = SQL & "  select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal (18, " & nDecimali & "),  min(Valore*REM_Anagrafica.dbo.cp_convFatt(@IdSensore)) over(partition by convert(varchar,Data,111))) , -9999) as Valore,"

                                        Else
                                            SQL = SQL & "  select distinct A1.idSensore, convert(varchar,Data,111)  as Data, isnull(convert(decimal (18, " & nDecimali & "),  min(Valore) over(partition by convert(varchar,Data,111))), -9999) as Valore,"
                                        End If

                                    Else
                                        SQL = SQL & "select A1.idSensore, convert(varchar,Data,111)  as Data,"

                                        If sMisuraPubblica = "S" Then
                                            SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), A1.Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, "
                                        Else
                                            SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, "
                                        End If

                                    End If

                                    SQL = SQL & " Stato "

                                    SQL = SQL & " from " & sDB & ".." & sTabella & "  A1 "

                                    SQL = SQL & " where A1.idSensore=@IdSensore and A1.Data >= @DataPartenza and A1.Data <=@DataArrivo"

                                    SQL = SQL & " AND idOperatore in (" & sIdOperatore & ") "

                                    SQL = SQL & " AND idPeriodo=" & sIdperiodo & " "

                                    If sDatiInvalidi <> "S" Then SQL = SQL & " AND A1.Stato>=0 "

                                    ' For 12 and 13 the window already gives one value per day, so
                                    ' only the other Funzione values group the inner rows.
                                    If nIdFunzione = 12 Or nIdFunzione = 13 Then

                                        SQL = SQL & " ) as A0 "

                                    Else

                                        SQL = SQL & " group by convert(varchar,Data,111) , A1.idSensore , A1.Stato, A1.Valore) as A0 "

                                    End If

                                    SQL = SQL & " On A.Data=A0.Data order by A.Data"

                                End If

                                Cmd = CreaComando(SQL, conDatiH, sIdSensore, dPartenza, dArrivo)

                                Dr = Cmd.ExecuteReader

                                Dim Riga As String

                                Riga = ""

                                objSW = New StreamWriter(sFileOut, True)

                                Do While Dr.Read

                                    Riga = sIdSensore & vbTab & Dr("data")

                                    If Dr("Valore") = -9999 Then

                                        Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                                    ElseIf Dr("Stato") >= 0 Then

                                        Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                                    Else

                                        If sValoreDatoInvalido = "S" Then

                                            Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                                        Else

                                            Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                                        End If

                                    End If

                                    If sStatoDato = "S" Then Riga = Riga & vbTab & Dr("Stato")

                                    objSW.WriteLine(Riga)

                                Loop

                                objSW.Close()

                                objSW = Nothing

                                Dr.Close()

                                Cmd = Nothing

                            Else

                                File.Create(sFileOut).Close()

                            End If

                        Else

                            ' No registry row: the query is logged, and no file is deleted or
                            ' written.
                            ScriviLog(" Errore: " & SQL_Sens)

                        End If

                        Dr2.Close()

                        Cmd2 = Nothing

                    Catch db_er As Exception

                        ScriviLog(db_er.Message)

                        ' Whatever the error left open is closed, so that the next requests can use
                        ' the connections and the output file.
                        If objSW IsNot Nothing Then objSW.Close()

                        If Dr IsNot Nothing Then Dr.Close()

                        If Dr2 IsNot Nothing Then Dr2.Close()

                    End Try

                ' Only H reaches this case, so the period filter below is 3. The operator follows
                ' Funzione as for R, and the file is named after the registry's operator.
                Case Else

                    Dim SQL_Sens = "select NomeDB, NomeTabella, idTipoSensore, Frequenza, D.idPeriodo, idOperatore, idFunzione, E.idTipoStazione "

                    SQL_Sens = SQL_Sens & " from LegameSensorePerArea A, Sensori B,  ElencoFunzioniPerSensore D, TranscodificaTipologia E  "

                    SQL_Sens = SQL_Sens & " where A.idSensore=B.idSensore AND A.idSensore=D.idSensore  AND B.idTipoSensore=E.idTipologia "

                    SQL_Sens = SQL_Sens & " AND IdAreaMem=4  "

                    If nIdFunzione = 0 Then

                        SQL_Sens = SQL_Sens & "  and idOperatore in (1,4) "

                    Else

                        SQL_Sens = SQL_Sens & "  and idOperatore = " & nIdFunzione

                    End If

                    SQL_Sens = SQL_Sens & " and A.idSensore = @IdSensore"

                    If UCase(sServizio) = "H" Then

                        SQL_Sens = SQL_Sens & " and D.idPeriodo=3 "

                    Else

                        SQL_Sens = SQL_Sens & " and D.idPeriodo=4 "

                    End If

                    Dim sDB As String, sTabella As String, sIdperiodo As String, sIdOperatore As String, sIdFunzione As String, sFrequenza As String, sIdTipoSensore As String, sIdTipoStazione As String

                    Dim objSW As StreamWriter = Nothing

                    'qui comincio a guardare se ho i dati nelle tabelle dei rilevati orari

                    Try

                        Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

                        Dr2 = Cmd2.ExecuteReader

                        If Dr2.Read Then

                            sDB = Dr2("NomeDB")

                            sTabella = Dr2("NomeTabella")

                            sIdperiodo = Dr2("idPeriodo")

                            sIdOperatore = Dr2("idOperatore")

                            sIdFunzione = Dr2("idFunzione")

                            sFrequenza = Dr2("Frequenza")

                            sIdTipoSensore = Dr2("idTipoSensore")

                            sIdTipoStazione = Dr2("idTipoStazione")

                            frmEstrattore32Bit.txtSensore.Text = sIdSensore

                            Application.DoEvents()

                            Dim SQL As String = "select count(*) as NumDati"

                            SQL = SQL & " from " & sDB & ".." & sTabella

                            SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore

                            SQL = SQL & " AND idPeriodo=" & sIdperiodo & " and Data between @DataPartenza AND @DataArrivo "

                            If UCase(sDatiInvalidi) <> "S" Then SQL = SQL & " and Stato>= 0  "

                            Cmd = CreaComando(SQL, conDatiH, sIdSensore, dPartenza, dArrivo)

                            Dr = Cmd.ExecuteReader

                            Dr.Read()

                            Dim sFileOut As String
                            sFileOut = sDirOut & "\" & sIdSensore & "_" & UCase(sServizio) & "_" & sIdOperatore & ".txt"

                            If File.Exists(sFileOut) Then File.Delete(sFileOut)

                            If Dr("NumDati") > 0 Then

                                bExport = True

                            Else

                                bExport = False

                            End If

                            Dr.Close()

                            Cmd = Nothing

                            If bExport Then

                                Dim nDecimali As Integer

                                'Qui gestisco il caso delle misure , decidere come gestire

                                If sIdTipoSensore = 161 Or sIdTipoSensore = 162 Or sIdTipoSensore = 181 Or sIdTipoSensore = 182 Then

                                    nDecimali = 3

                                ElseIf sIdTipoSensore = 164 Or sIdTipoSensore = 183 Then

                                    nDecimali = 2

                                ElseIf sIdTipoStazione = 5 Then

                                    nDecimali = 6 'aerosol pm10

                                ElseIf sIdTipoSensore = 10 Then

                                    nDecimali = 0 'pluviometri

                                Else

                                    nDecimali = 1

                                End If


                                If RiempiBuchi = "N" Then

                                    ' H without filling writes the stored period 3 rows as they
                                    ' are, one line per distinct timestamp, value and status.
                                    SQL = "select distinct convert(varchar, Data, 121) as data, "

                                    If sMisuraPubblica = "S" Then

                                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"

                                    Else
                                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                                    End If

                                    SQL = SQL & " from " & sDB & ".." & sTabella

                                    SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore

                                    SQL = SQL & " AND idPeriodo=" & sIdperiodo & " and Data between @DataPartenza AND @DataArrivo "

                                    If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                                    SQL = SQL & " order by data"

                                Else

                                    SQL = "select distinct convert(varchar, A.Data, 121) as data, "

                                    If sMisuraPubblica = "S" Then

                                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"

                                    Else
                                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                                    End If

                                    SQL = SQL & " from ( "

                                    SQL = SQL & " select Data from REM_Anagrafica..SerieTemporale where Data between @DataPartenza AND @DataArrivo "

                                    ' For H the filled series keeps the timestamps at minute 0,
                                    ' one per hour: 10:00 is kept and 10:30 dropped.
                                    If UCase(sServizio) = "H" Then

                                        SQL = SQL & " AND datepart(minute,data) % 60 = 0 ) as A left join "

                                    Else

                                        SQL = SQL & " AND (datepart(HH ,data) * 60 + datepart(minute,data)) = 0  ) as A left join "

                                    End If

                                    SQL = SQL & " ( select Data, Valore, Stato from " & sDB & ".." & sTabella

                                    SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore

                                    SQL = SQL & " AND idPeriodo=" & sIdperiodo

                                    SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo  "

                                    If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0  "

                                    SQL = SQL & " ) as B on A.Data=B.data "

                                    SQL = SQL & " order by 1"

                                End If

                                Cmd = CreaComando(SQL, conDatiH, sIdSensore, dPartenza, dArrivo)

                                Dr = Cmd.ExecuteReader

                                Dim Riga As String

                                Riga = ""

                                objSW = New StreamWriter(sFileOut, True)


                                Do While Dr.Read

                                    Riga = sIdSensore & vbTab & Dr("data")

                                    If Dr("Valore") = -9999 Then

                                        Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                                    ElseIf Dr("Stato") >= 0 Then

                                        Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                                    Else

                                        If sValoreDatoInvalido = "S" Then

                                            Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                                        Else

                                            Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                                        End If

                                    End If

                                    If sStatoDato = "S" Then Riga = Riga & vbTab & Dr("Stato")

                                    objSW.WriteLine(Riga)

                                Loop

                                objSW.Close()

                                objSW = Nothing

                                Dr.Close()

                                Cmd = Nothing

                            Else

                                File.Create(sFileOut).Close()

                            End If

                        Else

                            ScriviLog(" Errore: " & SQL_Sens)

                        End If

                        Dr2.Close()

                        Cmd2 = Nothing

                    Catch db_er As Exception

                        ScriviLog(db_er.Message)

                        ' Whatever the error left open is closed, so that the next requests can use
                        ' the connections and the output file.
                        If objSW IsNot Nothing Then objSW.Close()

                        If Dr IsNot Nothing Then Dr.Close()

                        If Dr2 IsNot Nothing Then Dr2.Close()

                    End Try

            End Select

        End If

#End Region

#Region "Estrazione Originali"

        ' O requests read from conDatiO and use registry area 2 whatever the date range is. Only
        ' the two registry lookups have a Try; an error in the data part propagates to
        ' LetturaParametri.
        If UCase(sServizio) = "O" Then

            Dim Cmd As SqlCommand

            Dim Dr As SqlDataReader

            Dim Cmd2 As SqlCommand

            Dim Dr2 As SqlDataReader

            Dim data As Date

            Dim AmbienteGestione As Integer

            data = dArrivo

            AmbienteGestione = 2

            ' First lookup: only the database and table for area 2; the sensor's details come from
            ' a second query.
            Dim SQL_Sens = "select NomeDB, NomeTabella from LegameSensorePerArea where IdAreaMem=" & AmbienteGestione & " and idSensore = @IdSensore"

            Dim sDB, sTabella, sIdPeriodo, sIdOperatore, sIdFunzione, sFrequenza, sIdTipoSensore As String

            Try

                Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

                Dr2 = Cmd2.ExecuteReader

                If Dr2.Read Then

                    sDB = Dr2("NomeDB")

                    sTabella = Dr2("NomeTabella")

                End If

                Dr2.Close()

                Cmd2 = Nothing

            Catch db_er As Exception

                ScriviLog(db_er.Message)

                ' The registry reader is closed, so that the next requests can use the connection.
                If Dr2 IsNot Nothing Then Dr2.Close()

                ' An error in a lookup ends this request without touching the output file.
                Exit Sub

            End Try

            'qui estraggo informazioni sul sensore

            SQL_Sens = "select idTipoSensore, Frequenza, C.idPeriodo, idOperatore, idFunzione"

            ' Second lookup: function 1 only, with the period whose DurataMinuti equals the
            ' sensor's Frequenza; Funzione 0 widens the operators to 1, 4 and 8.
            SQL_Sens = SQL_Sens & " from v_ElencoDettagliFunzionePerSensore A, Sensori B, ElencoPeriodi C  "

            SQL_Sens = SQL_Sens & " where A.idSensore=B.idSensore  "

            SQL_Sens = SQL_Sens & "  and idFunzione=1 and  B.Frequenza=C.DurataMinuti "

            SQL_Sens = SQL_Sens & " and A.idSensore = @IdSensore"

            If nIdFunzione = 0 Then

                SQL_Sens = SQL_Sens & "  and idOperatore in (1,4,8 ) "

            Else

                SQL_Sens = SQL_Sens & "  and idOperatore = " & nIdFunzione

            End If

            Try

                Cmd2 = CreaComando(SQL_Sens, conAnag, sIdSensore, dPartenza, dArrivo)

                Dr2 = Cmd2.ExecuteReader

                If Dr2.Read Then

                    sIdPeriodo = Dr2("idPeriodo")

                    sIdOperatore = Dr2("idOperatore")

                    sIdFunzione = Dr2("idFunzione")

                    sFrequenza = Dr2("Frequenza")

                    sIdTipoSensore = Dr2("idTipoSensore")

                    frmEstrattore32Bit.txtSensore.Text = sIdSensore

                    Application.DoEvents()

                End If

                Dr2.Close()

                Cmd2 = Nothing

                ' qui comincio ad estrarre le informazioni relative al sensore

                'effettuo l'inner join con la tabella delle funzioni 

            Catch db_er As Exception

                ScriviLog(db_er.Message)

                ' The registry reader is closed, so that the next requests can use the connection.
                If Dr2 IsNot Nothing Then Dr2.Close()

                Exit Sub

            End Try

            ' Subquery A holds every reading in the range, and b the earliest DataInserimento of
            ' each timestamp. The join compares insertion times only, not timestamps, so it keeps
            ' each reading whose DataInserimento equals the earliest insertion time of any
            ' timestamp in the range. The first-inserted reading of each timestamp is always among
            ' them.
            Dim SQL As String = "select count(*) as NumDati"

            SQL = SQL & " from ( select idSensore, Data, Valore, Stato,DataInserimento  from  " & sDB & ".." & sTabella

            SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore & " and idFunzione=" & sIdFunzione

            SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo ) as A , "

            SQL = SQL & "( select Data, count(*) as Quanti, min(Datainserimento) as DataInserimento from " & sDB & ".." & sTabella

            SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore & " and idFunzione=" & sIdFunzione

            SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo group by Data ) as b "

            SQL = SQL & " where A.DataInserimento=B.DataInserimento "

            If UCase(sDatiInvalidi) <> "S" Then SQL = SQL & " and Stato>= 0  "

            Cmd = CreaComando(SQL, conDatiO, sIdSensore, dPartenza, dArrivo)

            Dr = Cmd.ExecuteReader

            Dr.Read()

            Dim sFileOut As String
            ' Named after the operator from the second lookup, like R and H.
            sFileOut = sDirOut & "\" & sIdSensore & "_" & UCase(sServizio) & "_" & sIdOperatore & ".txt"

            If File.Exists(sFileOut) Then File.Delete(sFileOut)

            If Dr("NumDati") > 0 Then

                bExport = True

            Else

                bExport = False

            End If

            Dr.Close()

            Cmd = Nothing

            If bExport Then

                ' O scales only by sensor type and uses 1 decimal for everything else, including
                ' station type 5 and sensor type 10.
                Dim nDecimali As Integer

                'Qui gestisco il caso delle misure , decidere come gestire

                If sIdTipoSensore = 161 Or sIdTipoSensore = 162 Or sIdTipoSensore = 181 Or sIdTipoSensore = 182 Then

                    nDecimali = 3

                ElseIf sIdTipoSensore = 164 Or sIdTipoSensore = 183 Then

                    nDecimali = 2

                Else

                    nDecimali = 1

                End If

                If RiempiBuchi = "N" Then

                    SQL = "select distinct convert(varchar, A.Data, 121) as data, "

                    If sMisuraPubblica = "S" Then

                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"

                    Else
                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                    End If

                    SQL = SQL & " from ( select idSensore, Data, Valore, Stato,DataInserimento  from  " & sDB & ".." & sTabella

                    SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore & " and idFunzione=" & sIdFunzione

                    SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo ) as A , "

                    SQL = SQL & "( select Data, count(*) as Quanti, min(Datainserimento) as DataInserimento from " & sDB & ".." & sTabella

                    SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore & " and idFunzione=" & sIdFunzione

                    SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo group by Data ) as b "

                    SQL = SQL & " where A.DataInserimento=B.DataInserimento "

                    If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0 "

                    SQL = SQL & " order by Data "

                Else

                    SQL = "select distinct convert(varchar, A.Data, 121) as data,"

                    If sMisuraPubblica = "S" Then

                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore* REM_Anagrafica.dbo.cp_convFatt(@IdSensore)),-9999) as valore, isnull(Stato,-2) as Stato"

                    Else
                        SQL = SQL & " isnull(convert(decimal(18," & nDecimali & "), Valore),-9999) as valore, isnull(Stato,-2) as Stato"
                    End If

                    SQL = SQL & " from ( "

                    SQL = SQL & " select Data from REM_Anagrafica..SerieTemporale where Data between @DataPartenza AND @DataArrivo "

                    ' Same minute rule as R: Frequenza 5 keeps minutes 0, 5, 10 and so on up to
                    ' 55.
                    SQL = SQL & " AND datepart(minute,data) % " & sFrequenza & "= 0 ) as A left join ( "

                    SQL = SQL & " select A.idSensore , A.Data, A.Valore, A.Stato  "

                    SQL = SQL & " from ( select idSensore, Data, Valore, Stato,DataInserimento  from  " & sDB & ".." & sTabella

                    SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore & " and idFunzione=" & sIdFunzione

                    SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo ) as A , "

                    SQL = SQL & "( select Data, count(*) as Quanti, min(Datainserimento) as DataInserimento from " & sDB & ".." & sTabella

                    SQL = SQL & " where idSensore=@IdSensore AND idOperatore=" & sIdOperatore & " and idFunzione=" & sIdFunzione

                    SQL = SQL & " AND Data between @DataPartenza AND @DataArrivo group by Data ) as b "

                    SQL = SQL & " where A.DataInserimento=B.DataInserimento "

                    If sDatiInvalidi <> "S" Then SQL = SQL & " and Stato>= 0 "

                    SQL = SQL & ") as B on A.Data=B.data "

                    SQL = SQL & " order by 1 "

                End If

                Cmd = CreaComando(SQL, conDatiO, sIdSensore, dPartenza, dArrivo)

                Dr = Cmd.ExecuteReader

                Dim Riga As String

                Riga = ""

                Dim objSW As StreamWriter

                objSW = New StreamWriter(sFileOut, True)

                Do While Dr.Read

                    Riga = sIdSensore & vbTab & Dr("data")

                    If Dr("Valore") = -9999 Then

                        Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                    ElseIf Dr("Stato") >= 0 Then

                        Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                    Else

                        If sValoreDatoInvalido = "S" Then

                            Riga = Riga & vbTab & Replace(Dr("Valore"), ",", ".")

                        Else

                            Riga = Riga & vbTab & Replace(fValoreBuchi, ",", ".")

                        End If

                    End If

                    If sStatoDato = "S" Then Riga = Riga & vbTab & Dr("Stato")

                    objSW.WriteLine(Riga)

                Loop

                objSW.Close()

                objSW = Nothing

                Dr.Close()

                Cmd = Nothing

            End If

        End If

#End Region

    End Sub

    ''' <summary>
    ''' Processes one request file: opens the connections, runs RecuperaDati for each non-empty line
    ''' split on tabs, and closes everything in Finally. An exception escaping RecuperaDati is
    ''' logged with its type name and skips the remaining lines of this file, while Esporta goes on
    ''' with the next file.
    ''' </summary>
    Public Sub LetturaParametri(ByVal sNomeFile As String)

        Dim objSR As StreamReader = Nothing

        Try

            ' The registry connection alone decides whether the file is processed; the other three
            ' Open calls log their own failure and their results are not tested.
            If OpenConnAnag() Then

                OpenConnDati()

                OpenConnDatiH()

                OpenConnDatiO()

                Dim Linea As String

                objSR = New StreamReader(sNomeFile)

                ' The loop tests at the bottom. An empty file still runs it once: ReadLine returns
                ' Nothing, Len of Nothing is 0 so nothing is processed, and EndOfStream then ends
                ' the loop.
                Do

                    Dim Parametri() As String

                    Linea = objSR.ReadLine

                    ' Blank lines are skipped without being counted as requests.
                    If Len(Linea) > 0 Then

                        Parametri = Split(Linea, vbTab)

                        RecuperaDati(Parametri)

                    End If

                Loop Until objSR.EndOfStream

                objSR.Close()

                objSR = Nothing

                If bErr Then MessageBox.Show("Segnalazione errori, aprire il file di log per dettagli", "Messaggio")

            Else

                MessageBox.Show("Errore connessione DB!", "Messaggio", MessageBoxButtons.OK)


            End If

        Catch ex As Exception

            ScriviLog("Errore [LetturaParametri] " & ex.GetType().Name & " -->" & ex.Message)

        Finally

            ' Every connection is closed in every case, and the request file too when an error
            ' left it open.
            If objSR IsNot Nothing Then objSR.Close()

            CloseConnAnag()

            CloseConnDati()

            CloseConnDatiH()

            CloseConnDatiO()

        End Try

    End Sub

#End Region


#Region "Gestione flusso"

    ''' <summary>
    ''' With NomeFileRic set, only that file is read. Otherwise every file in DirIn ending in
    ''' lower-case .txt is read.
    ''' </summary>
    Public Sub Esporta()

        ' A non-blank NomeFileRic restricts the run to that one file in DirIn; a blank one
        ' processes the whole folder.
        If Len(Trim(sFileParametri)) > 0 Then

            Dim sNomeFile As String

            sNomeFile = sDirIn & "\" & sFileParametri

            If File.Exists(sNomeFile) Then

                ' The marker is removed before processing and created after it, so it is absent
                ' while the requests run.
                sNomeFileFine = sDirOut & "\" & "Richiesta.end"

                If File.Exists(sNomeFileFine) Then File.Delete(sNomeFileFine)

                LetturaParametri(sNomeFile)

                ' Reached even when requests failed, since LetturaParametri catches its own
                ' exceptions.
                File.CreateText(sNomeFileFine)

            Else

                ' A named file that does not exist produces no marker.
                MessageBox.Show("File di input (parametri) mancante.", "Avviso", MessageBoxButtons.OK)

                ScriviLog("File di inpunt (parametri) mancante.")

            End If


        Else

            sNomeFileFine = sDirOut & "\" & "Richiesta.end"

            If File.Exists(sNomeFileFine) Then File.Delete(sNomeFileFine)

            ' Files are processed in the order Directory.GetFiles returns them, and each one gets
            ' its own opening and closing of the connections.
            For Each sNomeFile As String In Directory.GetFiles(sDirIn)

                If sNomeFile.EndsWith(".txt") Then LetturaParametri(sNomeFile)

            Next

            File.CreateText(sNomeFileFine)

        End If

    End Sub

#End Region


    ''' <summary>
    ''' Fills the module fields: the log path and connection strings from the application settings,
    ''' then each parameter from the XML file named by NomeFileCFG, read from a par element by its
    ''' Nome attribute with the value in Valore. Any problem with the XML file, and each
    ''' inconsistent combination checked below, logs a message and ends the program with End.
    ''' </summary>
    Public Sub LeggiImpostazioni()

        Dim objXmlDocPars As XmlDocument
        objXmlDocPars = New XmlDocument()

        Try
            ' Read first so that the ScriviLog calls below have a file to write to.
            sFileLog = ConfigurationManager.AppSettings("FileLog")

            ' The catalog is appended to the configured text, which holds the server and login,
            ' so each configured connection string must end with a semicolon.
            msConnStringAnag = ConfigurationManager.AppSettings("ConnectionString") & "Initial Catalog=REM_Anagrafica"

            msConnStringDati = ConfigurationManager.AppSettings("ConnectionStringDati") & "Initial Catalog=REM_Anagrafica"

            msConnStringDatiH = ConfigurationManager.AppSettings("ConnectionStringDatiH") & "Initial Catalog=REM_Anagrafica"

            msConnStringDatiO = ConfigurationManager.AppSettings("ConnectionStringDatiO") & "Initial Catalog=REM_Anagrafica"

            Dim sNomeFileCfg As String

            ' A missing setting gives Nothing, File.Exists then returns False, and the program
            ' ends as if the file were absent.
            sNomeFileCfg = ConfigurationManager.AppSettings("NomeFileCFG")

            If File.Exists(sNomeFileCfg) Then

                Try

                    objXmlDocPars.Load(sNomeFileCfg)

                    ' Each parameter must exist as an element. SelectSingleNode returns Nothing
                    ' for a missing one, reading Value then throws, and the inner Catch logs that
                    ' before ending the program. Only RiempiBuchi and Invalidi get a default, when
                    ' their Valore is empty.
                    sFileParametri = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='NomeFileRic']/@Valore").Value

                    sDirIn = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='DirIn']/@Valore").Value

                    sDirOut = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='DirOut']/@Valore").Value

                    RiempiBuchi = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='RiempiBuchi']/@Valore").Value

                    If RiempiBuchi = Nothing Then RiempiBuchi = "N"

                    sValoreRiempiBuchi = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='ValoreRiempiBuchi']/@Valore").Value

                    ' An empty ValoreRiempiBuchi leaves fValoreBuchi at 0; text that is not a
                    ' number under the current culture throws and ends the program through the
                    ' inner Catch.
                    If sValoreRiempiBuchi <> Nothing Then fValoreBuchi = sValoreRiempiBuchi

                    sStatoDato = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='StatoDato']/@Valore").Value

                    sValoreDatoInvalido = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='ValoreInvalido']/@Valore").Value

                    sSerieOriginale = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='SerieOriginale']/@Valore").Value

                    ' Converted to Integer, so text that is not numeric ends the program the same
                    ' way.
                    nIdFunzione = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='Funzione']/@Valore").Value

                    sDatiInvalidi = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='Invalidi']/@Valore").Value

                    If sDatiInvalidi = Nothing Then sDatiInvalidi = "N"

                    ' Rejected combinations: invalid rows requested with their values but no
                    ' status column, invalid rows with neither a status column nor a fill value,
                    ' and invalid values with no status column whether or not invalid rows are
                    ' requested. E.g. Invalidi S, StatoDato N, ValoreInvalido N and an empty
                    ' ValoreRiempiBuchi ends the program.
                    If sDatiInvalidi = "S" AndAlso sStatoDato = "N" Then

                        If sValoreDatoInvalido = "S" Then

                            ScriviLog("Errore in configurazione: richiesti i dati invalidi con valore ma senza colonna di stato")

                            End

                        End If

                        If sValoreRiempiBuchi = Nothing Then

                            ScriviLog("Errore in configurazione: richiesti i dati invalidi senza colonna di stato ma senza specificare un valore per RiempiBuchi")

                            End

                        End If

                    End If

                    If sValoreDatoInvalido = "S" And sStatoDato = "N" Then

                        ScriviLog("Errore in configurazione: richiesti i valori dei dati invalidi ma senza colonna di stato")

                        End

                    End If

                    ' Read last, so it takes no part in the checks above; if it is missing, the
                    ' program ends as it does for the other parameters.
                    sMisuraPubblica = objXmlDocPars.SelectSingleNode("//Parametri/par[./@Nome='MisuraPubblica']/@Valore").Value


                Catch ex As Exception

                    ScriviLog("Errore in lettura del file di configurazione: File " & _
                        sNomeFileCfg & " - Errore <" & ex.Message & ">")

                    End

                End Try

            Else

                ScriviLog("File di configurazione " & sNomeFileCfg & " mancante.")

                End

            End If

            Application.DoEvents()

        Catch ex As Exception

            ' Errors outside the XML handling, such as reading the application settings, are only
            ' logged, and the program carries on.
            ScriviLog(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Appends one line with the short date, the short time and the message to the log file named
    ''' in the settings. Every error is swallowed, including a log path that has not been read yet,
    ''' so logging never interrupts the caller and a failed write leaves no trace.
    ''' </summary>
    Public Sub ScriviLog(ByVal sMsg As String)
        Try
            Using w As StreamWriter = File.AppendText(sFileLog)
                w.WriteLine("{0} {1} - {2}", DateTime.Now.ToShortDateString, DateTime.Now.ToShortTimeString, sMsg)
                ' Close the writer and underlying file.
                w.Close()
            End Using
        Catch ex As Exception
        End Try

    End Sub

End Module
