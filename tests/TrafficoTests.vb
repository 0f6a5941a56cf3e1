''' <summary>Campionamento del traffico per interfaccia e finestra del grafico.</summary>
Public Class TrafficoTests

    <Fact>
    Public Sub MonitorTraffico_PrimaLetturaBaseLinePoiIntervalliESessione()
        ' The first sample is only a baseline: each non-loopback interface is listed with zero
        ' interval and session counts. NotEmpty needs at least one such interface on the machine.
        Dim monitor As New MonitorTraffico()
        Dim prima = monitor.Campiona()
        Assert.NotEmpty(prima)
        Assert.DoesNotContain(prima, Function(s) s.Tipo = Net.NetworkInformation.NetworkInterfaceType.Loopback)
        Assert.All(prima, Sub(s)
                              Assert.Equal(0L, s.RxIntervallo)
                              Assert.Equal(0L, s.RxSessione)
                          End Sub)
        Assert.Equal(0L, monitor.RxSessione)

        Threading.Thread.Sleep(200)
        ' After one interval the session count equals that interval for each interface, and the
        ' monitor's totals are the sums over all interfaces.
        Dim seconda = monitor.Campiona()
        Assert.Equal(prima.Select(Function(s) s.Id).OrderBy(Function(x) x), seconda.Select(Function(s) s.Id).OrderBy(Function(x) x))
        Assert.All(seconda, Sub(s)
                                Assert.True(s.RxIntervallo >= 0 AndAlso s.TxIntervallo >= 0)
                                Assert.Equal(s.RxIntervallo, s.RxSessione)
                            End Sub)
        Assert.Equal(seconda.Sum(Function(s) s.RxIntervallo), monitor.RxSessione)
        Assert.Equal(seconda.Sum(Function(s) s.TxIntervallo), monitor.TxSessione)
    End Sub

    <Fact>
    Public Sub StoriaVelocita_TieneLaFinestraEIPicchiDallAvvio()
        Dim storia As New StoriaVelocita()
        Dim inizio = #2026-06-01 12:00:00#
        ' Samples older than the 120-second window are dropped. The one at 121 s evicts the one at
        ' 0 s (121 s old) but keeps the one at 60 s (61 s old), and the peaks still hold 5000 and
        ' 100 from the evicted sample.
        storia.Aggiungi(inizio, 5000, 100, 120)
        storia.Aggiungi(inizio.AddSeconds(60), 10, 20, 120)
        storia.Aggiungi(inizio.AddSeconds(121), 30, 40, 120)
        Assert.Equal(2, storia.Campioni.Count)
        Assert.Equal(inizio.AddSeconds(60), storia.Campioni.Peek().Istante)
        Assert.Equal(30.0, storia.Ultimo.Rx)
        Assert.Equal(5000.0, storia.PiccoRx)
        Assert.Equal(100.0, storia.PiccoTx)
    End Sub

End Class
