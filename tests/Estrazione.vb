Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built EstrazioneDati.exe in a temporary folder of its own, run under Mono and Xvfb against
''' two SQL Server stand-ins loaded with the schema and the test's SQL: one for ConnectionStringDati,
''' the other, without the rows of REM_Dati, for the other connections.
''' </summary>
Public NotInheritable Class Estrazione
    Implements IDisposable

    Private Shared ReadOnly Radice As String = TrovaRadice()
    Private Shared ReadOnly Configurazione As String = Path.GetFileName(Path.GetDirectoryName(AppContext.BaseDirectory.TrimEnd("/"c)))
    Public ReadOnly Cartella As String = Directory.CreateTempSubdirectory("estrazione").FullName
    Private ReadOnly Server As New List(Of Process)

    Public Sub New(sql As String)
        Dim connessione = {Avvia(sql & "DELETE FROM REM_Dati.Misure;"), Avvia(sql)}
        File.Copy(Path.Combine(Radice, "src", "bin", Configurazione, "net48", "EstrazioneDati.exe"), Path.Combine(Cartella, "EstrazioneDati.exe"))
        File.WriteAllText(Path.Combine(Cartella, "EstrazioneDati.exe.config"),
            "<configuration><appSettings><add key=""FileLog"" value=""EstrazioneDati.log""/>" &
            "<add key=""ConnectionString"" value=""" & connessione(0) & """/><add key=""ConnectionStringDati"" value=""" & connessione(1) & """/>" &
            "<add key=""ConnectionStringDatiH"" value=""" & connessione(0) & """/><add key=""ConnectionStringDatiO"" value=""" & connessione(0) & """/>" &
            "<add key=""NomeFileCFG"" value=""Parametri.xml""/></appSettings></configuration>")
        Directory.CreateDirectory(Path.Combine(Cartella, "Richieste"))
    End Sub

    ' Starts a stand-in on a free port and returns the start of a connection string for it.
    Private Function Avvia(sql As String) As String
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim porta = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim dati = Path.Combine(Cartella, porta & ".sql")
        File.WriteAllText(dati, Estrazione.Dati("Base.sql") & sql)
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        For Each argomento In {Path.Combine(Radice, "stubs", "SqlServer", "bin", Configurazione, "net10.0", "SqlServer.dll"), porta.ToString(),
                               Path.Combine(Radice, "stubs", "SqlServer", "Schema.sql"), dati}
            info.ArgumentList.Add(argomento)
        Next
        Server.Add(Process.Start(info))
        Server.Last().StandardOutput.ReadLine()
        Return "Data Source=localhost," & porta & ";"
    End Function

    Public Shared Function Dati(ParamArray nomi As String()) As String
        Return String.Concat(nomi.Select(Function(nome) File.ReadAllText(Path.Combine(Radice, "tests", "Data", nome))))
    End Function

    ''' <summary>
    ''' Writes the requests (fields split by |) into Richieste\Richiesta.txt, unless Nothing, and the
    ''' parameter file with the defaults and the given Nome=Valore pairs; then runs the program on an
    ''' empty Output folder and a new log, and waits for it to end.
    ''' </summary>
    Public Sub Esegui(richieste As String(), ParamArray parametri As String())
        If richieste IsNot Nothing Then ScriviRichieste("Richiesta.txt", richieste)
        Dim valori As New Dictionary(Of String, String) From {
            {"NomeFileRic", ""}, {"DirIn", "./Richieste"}, {"DirOut", "./Output"}, {"RiempiBuchi", "N"}, {"ValoreRiempiBuchi", "-999"},
            {"StatoDato", "N"}, {"ValoreInvalido", "N"}, {"SerieOriginale", "N"}, {"Funzione", "0"}, {"Invalidi", "N"}, {"MisuraPubblica", "N"}}
        For Each coppia In parametri
            valori(coppia.Split("="c)(0)) = coppia.Split("="c)(1)
        Next
        File.WriteAllText(Path.Combine(Cartella, "Parametri.xml"),
            "<Parametri>" & String.Concat(valori.Select(Function(v) "<par Nome=""" & v.Key & """ Valore=""" & v.Value & """/>")) & "</Parametri>")
        Dim uscita = Path.Combine(Cartella, "Output")
        If Directory.Exists(uscita) Then Directory.Delete(uscita, True)
        Directory.CreateDirectory(uscita)
        File.Delete(Path.Combine(Cartella, "EstrazioneDati.log"))
        Dim info As New ProcessStartInfo("xvfb-run") With {.WorkingDirectory = Cartella}
        For Each argomento In {"-a", "mono", "EstrazioneDati.exe"}
            info.ArgumentList.Add(argomento)
        Next
        info.Environment("MONO_IOMAP") = "all"
        Using programma = Process.Start(info)
            Assert.True(programma.WaitForExit(120000), "EstrazioneDati non è terminato")
        End Using
    End Sub

    Public Sub ScriviRichieste(nome As String, righe As String())
        File.WriteAllLines(Path.Combine(Cartella, "Richieste", nome), righe.Select(Function(r) r.Replace("|", vbTab)))
    End Sub

    ''' <summary>The lines of an output file, with | for each tab.</summary>
    Public Function Righe(nome As String) As String()
        Return File.ReadAllLines(Path.Combine(Cartella, "Output", nome)).Select(Function(r) r.Replace(vbTab, "|")).ToArray()
    End Function

    Public Function Uscite() As String()
        Return Directory.GetFiles(Path.Combine(Cartella, "Output")).Select(Function(f) Path.GetFileName(f)).Order().ToArray()
    End Function

    Public Function Log() As String
        Dim nome = Path.Combine(Cartella, "EstrazioneDati.log")
        Return If(File.Exists(nome), File.ReadAllText(nome), "")
    End Function

    Private Shared Function TrovaRadice() As String
        Dim cartella = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(cartella, "EstrazioneDati.slnx"))
            cartella = Path.GetDirectoryName(cartella.TrimEnd("/"c))
        Loop
        Return cartella
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each processo In Server
            processo.Kill(True)
            processo.WaitForExit()
        Next
        Directory.Delete(Cartella, True)
    End Sub

End Class
