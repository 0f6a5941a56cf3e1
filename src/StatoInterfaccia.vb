Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>Stato di una scheda di rete attiva, con traffico e indirizzi.</summary>
Public NotInheritable Class StatoInterfaccia
    Public Id As String
    Public Nome As String
    Public Descrizione As String
    Public Tipo As NetworkInterfaceType
    Public VelocitaLink As Long
    Public Mac As String = ""
    Public IndirizziIpv4 As String = ""
    Public Gateway As String = ""

    ''' <summary>Traffico nell'ultimo intervallo, in byte al secondo.</summary>
    Public RxAlSecondo As Double
    Public TxAlSecondo As Double
    Public RxIntervallo As Long
    Public TxIntervallo As Long

    ''' <summary>Byte intercorsi dall'avvio del programma.</summary>
    Public RxSessione As Long
    Public TxSessione As Long

    Public ReadOnly Property TipoLeggibile As String
        Get
            Select Case Tipo
                Case NetworkInterfaceType.Ethernet,
                     NetworkInterfaceType.FastEthernetT,
                     NetworkInterfaceType.FastEthernetFx,
                     NetworkInterfaceType.GigabitEthernet
                    Return "Ethernet"
                Case NetworkInterfaceType.Wireless80211 : Return "Wi-Fi"
                Case NetworkInterfaceType.Ppp : Return "PPP / VPN"
                Case NetworkInterfaceType.Wman,
                     NetworkInterfaceType.Wwanpp,
                     NetworkInterfaceType.Wwanpp2 : Return "Rete mobile"
                ' Types not listed above are shown by their enum name.
                Case Else : Return Tipo.ToString()
            End Select
        End Get
    End Property
End Class

''' <summary>
''' Raccoglie il traffico di rete per interfaccia. Il contatore dei byte parte
''' dall'avvio del programma: la velocita', invece, e' calcolata sull'ultimo
''' intervallo rispetto alla lettura precedente.
''' </summary>
Public NotInheritable Class MonitorTraffico

    ''' <summary>Contatori ultima lettura e sessione corrente di un'interfaccia.</summary>
    Private NotInheritable Class Contatori
        Public UltimoRx As Long
        Public UltimoTx As Long
        Public SessioneRx As Long
        Public SessioneTx As Long
    End Class

    Private ReadOnly _contatori As New Dictionary(Of String, Contatori)
    Private ReadOnly _orologio As Stopwatch = Stopwatch.StartNew()
    Private _ultimaLettura As TimeSpan

    Public Property RxSessione As Long
    Public Property TxSessione As Long

    Public Function Campiona() As List(Of StatoInterfaccia)
        Dim istante = _orologio.Elapsed
        ' Time since the previous call that read the adapter list. The first call measures from
        ' when the object was created.
        Dim secondi = (istante - _ultimaLettura).TotalSeconds

        Dim risultato As New List(Of StatoInterfaccia)
        Dim schede As NetworkInterface()
        Try
            schede = NetworkInterface.GetAllNetworkInterfaces()
        Catch ex As NetworkInformationException
            ' If the adapter list cannot be read, an empty list is returned and the counters,
            ' session totals and time of the last reading stay unchanged.
            Return risultato
        End Try
        _ultimaLettura = istante

        For Each scheda In schede
            ' Interfaces that are skipped keep their counters. When one returns, its first
            ' interval is measured against the last reading taken before it was skipped.
            If scheda.OperationalStatus <> OperationalStatus.Up OrElse
               scheda.NetworkInterfaceType = NetworkInterfaceType.Loopback OrElse
               scheda.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For

            Dim rx As Long, tx As Long, proprieta As IPInterfaceProperties
            Try
                Dim statistiche = scheda.GetIPv4Statistics()
                rx = statistiche.BytesReceived
                tx = statistiche.BytesSent
                proprieta = scheda.GetIPProperties()
            Catch ex As NetworkInformationException
                Continue For
            End Try

            Dim interfaccia As New StatoInterfaccia With {
                .Id = scheda.Id,
                .Nome = scheda.Name,
                .Descrizione = scheda.Description,
                .Tipo = scheda.NetworkInterfaceType,
                .VelocitaLink = scheda.Speed
            }
            CompilaIndirizzi(scheda, proprieta, interfaccia)

            Dim precedente As Contatori = Nothing
            If _contatori.TryGetValue(scheda.Id, precedente) Then
                ' If a counter goes backwards, for example from 5000 down to 1200, the interval is
                ' clamped to 0 rather than counted as negative.
                interfaccia.RxIntervallo = Math.Max(0L, rx - precedente.UltimoRx)
                interfaccia.TxIntervallo = Math.Max(0L, tx - precedente.UltimoTx)
                If secondi > 0 Then
                    ' Example: 3,000,000 bytes over 2 s gives 1,500,000 B/s. When secondi is 0,
                    ' the speed stays at 0.
                    interfaccia.RxAlSecondo = interfaccia.RxIntervallo / secondi
                    interfaccia.TxAlSecondo = interfaccia.TxIntervallo / secondi
                End If
                precedente.SessioneRx += interfaccia.RxIntervallo
                precedente.SessioneTx += interfaccia.TxIntervallo
            Else
                ' The first time an interface is seen, only a baseline is stored. Bytes counted
                ' before that reading never enter the session totals.
                precedente = New Contatori()
                _contatori(scheda.Id) = precedente
            End If
            precedente.UltimoRx = rx
            precedente.UltimoTx = tx
            interfaccia.RxSessione = precedente.SessioneRx
            interfaccia.TxSessione = precedente.SessioneTx

            ' These are the totals across all interfaces sampled in this pass.
            RxSessione += interfaccia.RxIntervallo
            TxSessione += interfaccia.TxIntervallo
            risultato.Add(interfaccia)
        Next
        Return risultato
    End Function

    ''' <summary>
    ''' Indirizzo fisico, IPv4 e gateway della scheda: servono a riconoscere
    ''' di quale rete si tratta.
    ''' </summary>
    Private Shared Sub CompilaIndirizzi(scheda As NetworkInterface,
                                        proprieta As IPInterfaceProperties,
                                        stato As StatoInterfaccia)
        Dim bytesMac = scheda.GetPhysicalAddress().GetAddressBytes()
        If bytesMac.Length > 0 Then
            ' Example: "AA-BB-CC-DD-EE-FF". If there is no physical address, Mac stays "".
            stato.Mac = String.Join("-", bytesMac.Select(Function(b) b.ToString("X2")))
        End If
        stato.IndirizziIpv4 = String.Join(", ",
            proprieta.UnicastAddresses.
                Where(Function(u) u.Address.AddressFamily = AddressFamily.InterNetwork).
                Select(Function(u) u.Address.ToString()))
        stato.Gateway = String.Join(", ",
            proprieta.GatewayAddresses.
                Where(Function(g) g.Address.AddressFamily = AddressFamily.InterNetwork AndAlso
                                  Not g.Address.Equals(IPAddress.Any)).
                Select(Function(g) g.Address.ToString()))
    End Sub
End Class

''' <summary>
''' Andamento recente della velocita', con sufficiente memoria per tracciare una
''' curva fluida senza accumulare campioni all'infinito.
''' </summary>
Public NotInheritable Class StoriaVelocita
    Public ReadOnly Campioni As New Queue(Of CampioneVelocita)
    Public Ultimo As CampioneVelocita
    Public PiccoRx As Double
    Public PiccoTx As Double

    Public Sub Aggiungi(istante As Date, rx As Double, tx As Double, secondiDaConservare As Integer)
        Ultimo = New CampioneVelocita With {.Istante = istante, .Rx = rx, .Tx = tx}
        Campioni.Enqueue(Ultimo)

        ' Samples older than the window are removed from the front. This relies on timestamps
        ' being added in increasing order.
        Dim soglia = istante.AddSeconds(-secondiDaConservare)
        While Campioni.Count > 0 AndAlso Campioni.Peek().Istante < soglia
            Campioni.Dequeue()
        End While

        ' Peaks cover every sample since creation, not just the ones still in the window.
        PiccoRx = Math.Max(PiccoRx, rx)
        PiccoTx = Math.Max(PiccoTx, tx)
    End Sub
End Class

Public Structure CampioneVelocita
    Public Istante As Date
    Public Rx As Double
    Public Tx As Double
End Structure
