Imports System.Globalization

''' <summary>Storico del traffico e registro dei cambi di IP pubblico, su file veri.</summary>
Public Class DatiLocaliTests

    ''' <summary>
    ''' Each call returns a path inside a fresh GUID-named folder under the temp directory, so tests
    ''' never share a file; the folder is not created here, and the first test's save and reload
    ''' therefore show that Storico can write into a folder that does not exist yet.
    ''' </summary>
    Private Shared Function FileTemporaneo(nome As String) As String
        Dim cartella = Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N"))
        Return Path.Combine(cartella, nome)
    End Function

    <Fact>
    Public Sub Storico_SommaPerGiornoEMese_SalvaERilegge()
        Dim percorso = FileTemporaneo("traffico.csv")
        Dim storico As New Storico(percorso)
        ' Two entries on the same day add up: 100+50 received and 10+5 sent give the 150 and 15
        ' checked for that day, and the month adds the next day's 7 and 3 for 157 and 18, while
        ' the entry in the following month stays out.
        storico.Aggiungi(#2026-03-10 08:00:00#, 100, 10)
        storico.Aggiungi(#2026-03-10 23:59:00#, 50, 5)
        storico.Aggiungi(#2026-03-11 12:00:00#, 7, 3)
        storico.Aggiungi(#2026-04-01 12:00:00#, 1000, 1000)
        ' A day with zero in both directions is added, but it must not be written as a row.
        storico.Aggiungi(#2026-03-12 12:00:00#, 0, 0)
        storico.Salva()

        Dim riletto As New Storico(percorso)
        Assert.Equal(New Long() {150, 15}, riletto.Giorno(#2026-03-10#))
        Assert.Equal(New Long() {157, 18}, riletto.Mese(#2026-03-20#))
        Assert.Equal(New Long() {0, 0}, riletto.Giorno(#2026-03-12#))
        ' Newest day first, and the zero-traffic day never became a row.
        Assert.Equal({#2026-04-01#, #2026-03-11#, #2026-03-10#}, riletto.Giorni().Select(Function(g) g.Key).ToArray())
    End Sub

    <Fact>
    Public Sub Storico_SaltaLeRigheIlleggibiliEScriveSoloSeCambiato()
        Dim percorso = FileTemporaneo("traffico.csv")
        Directory.CreateDirectory(Path.GetDirectoryName(percorso))
        ' Only rows with an ISO date and two numeric fields count: the header, the day-first date,
        ' the non-numeric field, the row with one number and the empty line are skipped, and the
        ' later row for the same day replaces the earlier one, giving 30 and 40 rather than 40 and
        ' 60.
        File.WriteAllLines(percorso, {"Giorno;ByteRicevuti;ByteInviati", "2026-01-02;10;20", "02/01/2026;1;1",
                                      "2026-01-03;x;1", "2026-01-04;5", "", "2026-01-02;30;40"})
        Dim storico As New Storico(percorso)
        Assert.Single(storico.Giorni())
        Assert.Equal(New Long() {30, 40}, storico.Giorno(#2026-01-02#))

        ' Backdating the file shows that a save with nothing changed leaves it untouched, since
        ' any write would move the timestamp.
        File.SetLastWriteTime(percorso, #2020-01-01#)
        storico.Salva()
        Assert.Equal(#2020-01-01#, File.GetLastWriteTime(percorso))

        ' Adding to a day loaded from disk sums onto its values, so 30+1 and 40+1 are read back.
        storico.Aggiungi(#2026-01-02 10:00:00#, 1, 1)
        storico.Salva()
        Assert.Equal(New Long() {31, 41}, New Storico(percorso).Giorno(#2026-01-02#))
    End Sub

    <Fact>
    Public Sub Storico_SenzaPercorso_RestaInMemoria()
        ' Without a path, Salva writes nothing and the totals live only in memory.
        Dim storico As New Storico(Nothing)
        storico.Aggiungi(Date.Today, 5, 6)
        storico.Salva()
        Assert.Equal(New Long() {5, 6}, storico.Giorno(Date.Today))
    End Sub

    <Fact>
    Public Sub RegistroIp_PrimoIndirizzo_Uguale_Cambio_Riletto()
        Dim percorso = FileTemporaneo("ip_pubblico.log")
        Dim registro As New RegistroIp(percorso)
        Assert.Null(registro.UltimoIp)

        ' Registra returns True only when the address differs from the last one, so the repeat an
        ' hour later returns False and writes nothing, and two changes leave two lines.
        Assert.True(registro.Registra(New InfoIpPubblico With {.Ipv4 = "203.0.113.5", .Istante = #2026-05-01 10:00:00#}))
        Assert.False(registro.Registra(New InfoIpPubblico With {.Ipv4 = "203.0.113.5", .Istante = #2026-05-01 11:00:00#}))
        Assert.True(registro.Registra(New InfoIpPubblico With {.Ipv4 = "198.51.100.7", .Ipv6 = "2001:db8::1", .Istante = #2026-05-02 09:30:00#}))
        Assert.Equal(2, File.ReadAllLines(percorso).Length)

        ' A new instance rebuilds the last address and the time of its change from the file.
        Dim riletto As New RegistroIp(percorso)
        Assert.Equal("198.51.100.7", riletto.UltimoIp)
        Assert.Equal(#2026-05-02 09:30:00#, riletto.UltimoCambio.Value)

        ' Only IPv6, with its hex digits in another case, is the same address.
        Assert.True(riletto.Registra(New InfoIpPubblico With {.Ipv6 = "2001:db8::a", .Istante = #2026-05-03 08:00:00#}))
        ' The IPv6-only entry becomes the last address, and a fresh instance compares the next one
        ' to it without regard to the case of the hex digits.
        Dim soloV6 As New RegistroIp(percorso)
        Assert.Equal("2001:db8::a", soloV6.UltimoIp)
        Assert.False(soloV6.Registra(New InfoIpPubblico With {.Ipv6 = "2001:DB8::A", .Istante = Date.Now}))
    End Sub

    <Fact>
    Public Sub RegistroIp_UltimaRigaIlleggibile_PartenzaSenzaStoria()
        Dim percorso = FileTemporaneo("ip_pubblico.log")
        Directory.CreateDirectory(Path.GetDirectoryName(percorso))
        ' The row before the blank line has an unreadable time, and the registry then starts with
        ' no history at all, even though the first row is valid.
        File.WriteAllLines(percorso, {"2026-05-01 10:00:00;203.0.113.5;", "ieri;198.51.100.7;", ""})
        Dim registro As New RegistroIp(percorso)
        Assert.Null(registro.UltimoIp)
        Assert.False(registro.UltimoCambio.HasValue)
    End Sub

End Class
