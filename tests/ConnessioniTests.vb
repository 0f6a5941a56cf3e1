Imports System.Net
Imports System.Net.Sockets

''' <summary>Le connessioni del PC lette dalle tabelle di rete, con processo e percorso.</summary>
Public Class ConnessioniTests

    <Fact>
    Public Sub Leggi_VedeAscoltoCoppiaStabilitaEUdpDelTest()
        ' The test's own process id and name are what every socket opened below must report, since
        ' the listener, both ends of the connection and the UDP socket all belong to this process.
        Dim pid = Process.GetCurrentProcess().Id
        Dim nome = Process.GetCurrentProcess().ProcessName
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint, so the
        ' test never depends on a fixed number being free.
        Dim ascolto As New TcpListener(IPAddress.Loopback, 0)
        ascolto.Start()
        Dim portaAscolto = CType(ascolto.LocalEndpoint, IPEndPoint).Port
        Using cliente As New TcpClient()
            cliente.Connect(IPAddress.Loopback, portaAscolto)
            ' Accepting the client gives a loopback pair in which each end appears as its own row:
            ' the outgoing one keyed by the client's port, and the incoming one by the listening
            ' port with the client's port as remote.
            Using servito = ascolto.AcceptTcpClient(), udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                Dim portaCliente = CType(cliente.Client.LocalEndPoint, IPEndPoint).Port
                Dim portaUdp = CType(udp.Client.LocalEndPoint, IPEndPoint).Port

                ' The table is read only once all sockets exist, and Single then fails if a row is
                ' missing or appears twice.
                Dim elenco = Connessioni.Leggi()

                ' The listening row shares its local port with the accepted end, so the state
                ' filter is what narrows it to a single match.
                Dim inAscolto = elenco.Single(Function(c) c.Protocollo = "TCP" AndAlso c.PortaLocale = portaAscolto AndAlso c.Stato = "In ascolto")
                Assert.Equal(pid, inAscolto.Pid)
                Assert.Equal(nome, inAscolto.Processo)
                Assert.Equal(IPAddress.Loopback, inAscolto.IndirizzoLocale)

                Dim uscente = elenco.Single(Function(c) c.Protocollo = "TCP" AndAlso c.PortaLocale = portaCliente)
                Assert.Equal(Connessioni.STATO_STABILITA, uscente.Stato)
                Assert.Equal(portaAscolto, uscente.PortaRemota)
                Assert.Equal(IPAddress.Loopback, uscente.IndirizzoRemoto)
                Assert.Equal(pid, uscente.Pid)
                Dim entrante = elenco.Single(Function(c) c.Protocollo = "TCP" AndAlso c.PortaLocale = portaAscolto AndAlso c.PortaRemota = portaCliente)
                Assert.Equal(Connessioni.STATO_STABILITA, entrante.Stato)

                Dim datagrammi = elenco.Single(Function(c) c.Protocollo = "UDP" AndAlso c.PortaLocale = portaUdp)
                Assert.Equal(pid, datagrammi.Pid)
                ' A UDP socket has no peer, so its row is expected to carry a remote port of zero.
                Assert.Equal(0, datagrammi.PortaRemota)
            End Using
        End Using
        ascolto.Stop()
    End Sub

    <Fact>
    Public Sub PercorsoProcesso_DelTestEDiUnPidInesistente()
        Dim percorso = Connessioni.PercorsoProcesso(Process.GetCurrentProcess().Id)
        Assert.True(File.Exists(percorso), percorso)
        ' The path must equal the executable file that MainModule reports for the running process.
        Assert.Equal(Process.GetCurrentProcess().MainModule.FileName, percorso)
        ' Integer.MaxValue serves as a pid with no process behind it, and the lookup must give
        ' Nothing rather than throw.
        Assert.Null(Connessioni.PercorsoProcesso(Integer.MaxValue))
    End Sub

End Class
