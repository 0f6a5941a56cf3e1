Imports System.Globalization
Imports System.Threading

''' <summary>Formattazione delle etichette, impostazioni, testi della licenza e testi legali.</summary>
Public Class RegoleTests

    <Fact>
    Public Sub Formato_ByteVelocitaBitUnitaAccorcia()
        Dim precedente = Thread.CurrentThread.CurrentCulture
        ' Invariant culture fixes the decimal point, so the expected strings use a dot on any
        ' machine.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Assert.Equal("512 B", Formato.FormattaByte(512))
            ' 1536 / 1024 = 1.5 is shown with two decimals, while 153600 / 1024 = 150 is shown
            ' with none.
            Assert.Equal("1.50 KB", Formato.FormattaByte(1536))
            Assert.Equal("150 KB", Formato.FormattaByte(153600))
            ' Negative sizes keep their sign, and TB is the largest unit, so 2048 TB is not
            ' carried to a higher one.
            Assert.Equal("-2.00 KB", Formato.FormattaByte(-2048))
            Assert.Equal("2048 TB", Formato.FormattaByte(2048.0 * 1024 ^ 4))
            Assert.Equal("15.0 MB/s", Formato.FormattaVelocita(15 * 1024 * 1024))
            ' Bit rates step by 1000: 1500000 bit/s becomes 1.5 Mbit/s, and 999 stays in bit/s.
            Assert.Equal("1.5 Mbit/s", Formato.FormattaBit(1500000))
            Assert.Equal("999 bit/s", Formato.FormattaBit(999))

            Dim divisore As Double
            ' ScegliUnita returns the unit name and sets the divisor by reference: 1023 stays in
            ' B/s with divisor 1, while 3000000 exceeds 1024² and picks MB/s with divisor 1048576.
            Assert.Equal("B/s", Formato.ScegliUnita(1023, divisore))
            Assert.Equal(1.0, divisore)
            Assert.Equal("MB/s", Formato.ScegliUnita(3000000, divisore))
            Assert.Equal(1048576.0, divisore)

            Assert.Equal("abc", Formato.Accorcia("abc", 3))
            ' A text over the limit is cut so that the three dots fit within it: 4 letters plus
            ' the dots make 7, and a text exactly at the limit is left whole.
            Assert.Equal("abcd...", Formato.Accorcia("abcdefghij", 7))
        Finally
            Thread.CurrentThread.CurrentCulture = precedente
        End Try
    End Sub

    <Fact>
    Public Sub Impostazioni_LimitiRipieghiEBooleani()
        ' Values come from this project's App.config.
        Assert.Equal(60, Impostazioni.Intero("ProvaNumero", 5, 1, 60))
        ' A value below the range is clamped to the minimum 1, while text that is not a number
        ' falls back to the default 5.
        Assert.Equal(1, Impostazioni.Intero("ProvaNegativo", 5, 1, 60))
        Assert.Equal(5, Impostazioni.Intero("ProvaTesto", 5, 1, 60))
        ' A missing key returns the default unchecked, even though 42 lies above the maximum of
        ' 10.
        Assert.Equal(42, Impostazioni.Intero("ChiaveAssente", 42, 1, 10))
        Assert.True(Impostazioni.Booleano("ProvaVero", False))
        ' The ProvaUno setting reads as False, so its text is not taken as true, and the False
        ' passed as the default comes back.
        Assert.False(Impostazioni.Booleano("ProvaUno", False))
        Assert.True(Impostazioni.Booleano("ChiaveAssente", True))
        ' The data folder is MonitorPC inside LocalApplicationData.
        Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MonitorPC"),
                     Impostazioni.CartellaDati())
    End Sub

    <Fact>
    Public Sub SituazioneLicenza_DescrizioniEUtilizzabilita()
        Dim prova As New SituazioneLicenza With {.Stato = StatoLicenza.Prova, .GiorniRimasti = 5}
        Assert.Equal("Versione di prova: 5 giorni rimanenti", prova.Descrizione())
        Assert.True(prova.Utilizzabile)
        ' With one day left, the wording switches to the last-day text.
        prova.GiorniRimasti = 1
        Assert.Equal("Versione di prova: ultimo giorno", prova.Descrizione())

        Dim finita As New SituazioneLicenza With {.Stato = StatoLicenza.ProvaScaduta}
        Assert.Equal("Il periodo di prova di 30 giorni e' terminato", finita.Descrizione())
        Assert.False(finita.Utilizzabile)

        Dim chiave As New ChiaveLicenza With {.Intestatario = "Rossi Srl", .Postazioni = 3, .Seriale = 77,
                                              .Scadenza = #2027-01-31#}
        Dim attiva As New SituazioneLicenza With {.Stato = StatoLicenza.Attiva, .Licenza = chiave}
        ' The active description joins the holder, the seat count, the expiry as day/month/year
        ' and the serial number.
        Assert.Equal("Licenza attiva, intestata a Rossi Srl, 3 postazioni, valida fino al 31/01/2027, n. 77", attiva.Descrizione())
        Assert.True(attiva.Utilizzabile)

        ' A licence from the service with no expiry is described as perpetual, and only the final
        ' part of its code is shown, after dots.
        Dim servizio As New SituazioneLicenza With {.Stato = StatoLicenza.Attiva, .DalServizio = True,
            .Licenza = New ChiaveLicenza With {.Intestatario = "Bianchi"}, .CodiceFinale = "X7K2"}
        Assert.Equal("intestata a Bianchi, perpetua, codice ...X7K2", servizio.DescrizioneLicenza())

        Dim scaduta As New SituazioneLicenza With {.Stato = StatoLicenza.Scaduta, .Licenza = chiave}
        Assert.Equal("Licenza scaduta il 31/01/2027", scaduta.Descrizione())
        Assert.False(scaduta.Utilizzabile)
    End Sub

    <Fact>
    Public Sub TestiLegali_RisorseESceltaPerLingua()
        Dim precedente = Thread.CurrentThread.CurrentUICulture
        Try
            ' An Italian UI culture picks the Italian contract, and any other, German here, falls
            ' back to the English one.
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("it-IT")
            Assert.Equal("EULA-it.txt", TestiLegali.Contratto())
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("de-DE")
            Assert.Equal("EULA-en.txt", TestiLegali.Contratto())
        Finally
            Thread.CurrentThread.CurrentUICulture = precedente
        End Try
        Assert.Contains("Contratto di licenza", TestiLegali.Testo("EULA-it.txt"))
        Assert.Contains("End User Licence Agreement", TestiLegali.Testo("EULA-en.txt"))
        Assert.Contains("ipinfo.io", TestiLegali.Testo("THIRD-PARTY-NOTICES.txt"))
        ' An unknown resource name returns Nothing rather than throwing.
        Assert.Null(TestiLegali.Testo("EULA-fr.txt"))
    End Sub

End Class
