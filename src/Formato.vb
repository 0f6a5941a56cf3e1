Imports System.Globalization

''' <summary>
''' Funzioni pure di formattazione, senza alcuna dipendenza: formato
''' binario (1 KB = 1024 byte).
''' </summary>
Public Module Formato

    Private ReadOnly Suffissi() As String = {"B", "KB", "MB", "GB", "TB"}

    ''' <summary>Formatta una quantita di byte usando un suffisso appropriato.</summary>
    Public Function FormattaByte(valore As Double) As String
        Dim i As Integer = 0
        ' Abs lets negative amounts scale too. Scaling stops at TB, so larger values stay in TB.
        Do While Math.Abs(valore) >= 1024 AndAlso i < Suffissi.Length - 1
            valore /= 1024
            i += 1
        Loop

        ' Fewer decimals as the number grows, with none for plain bytes: 1536 gives "1.50 KB",
        ' 153600 gives "150 KB".
        Dim formato As String = If(i = 0, "0",
                                If(Math.Abs(valore) < 10, "0.00",
                                If(Math.Abs(valore) < 100, "0.0",
                                "0")))
        Return valore.ToString(formato, CultureInfo.CurrentCulture) & " " & Suffissi(i)
    End Function

    ''' <summary>Formatta una velocita in byte al secondo.</summary>
    Public Function FormattaVelocita(bytePerSecondo As Double) As String
        Return FormattaByte(bytePerSecondo) & "/s"
    End Function

    ''' <summary>Formatta una velocita di rete: la rete si misura in bit,
    ''' non in byte, e con prefissi decimali (1 Kbit = 1000 bit).</summary>
    Public Function FormattaBit(bitPerSecondo As Long) As String
        Dim unita() As String = {"bit/s", "Kbit/s", "Mbit/s", "Gbit/s"}
        Dim valore As Double = bitPerSecondo
        Dim i As Integer = 0
        ' Without Abs, negative rates stay in bit/s. 1500000 gives "1.5 Mbit/s".
        Do While valore >= 1000 AndAlso i < unita.Length - 1
            valore /= 1000
            i += 1
        Loop
        Return valore.ToString("0.#", CultureInfo.CurrentCulture) & " " & unita(i)
    End Function

    ''' <summary>Sceglie un'unita di misura adatta a un valore massimo (utile per
    ''' allineare due serie nello stesso grafico, es. lettura e scrittura): ne
    ''' restituisce il suffisso e ne scrive il divisore in 'divisore'.</summary>
    Public Function ScegliUnita(massimo As Double, ByRef divisore As Double) As String
        divisore = 1
        Dim i As Integer = 0
        ' The divisor is always the power of 1024 for the returned suffix: 3000000 gives 1048576
        ' and "MB/s".
        Do While massimo >= divisore * 1024 AndAlso i < Suffissi.Length - 1
            divisore *= 1024
            i += 1
        Loop
        Return Suffissi(i) & "/s"
    End Function

    ''' <summary>Accorcia un testo troncandolo se supera il massimo di caratteri.</summary>
    Public Function Accorcia(testo As String, massimo As Integer) As String
        If testo.Length <= massimo Then Return testo
        ' Keeps three characters for the ellipsis, so the result is exactly massimo long. Needs
        ' massimo of at least 3.
        Return testo.Substring(0, massimo - 3) & "..."
    End Function

End Module
