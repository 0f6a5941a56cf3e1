''' <summary>
''' Indirizzo effettivo delle richieste ai servizi pubblici (IP pubblico, ipinfo.io, elenchi di
''' minacce). Con la variabile d'ambiente MONITORPC_SERVIZI_URL, come SOLLAZO_LICENZE_URL per il
''' servizio licenze, le richieste vanno a &lt;indirizzo&gt;/&lt;host&gt;/&lt;percorso&gt; invece che a
''' https://&lt;host&gt;/&lt;percorso&gt;; senza, restano come sono.
''' </summary>
Public Module ServiziPubblici

    Public Function Indirizzo(url As String) As String
        Dim base = Environment.GetEnvironmentVariable("MONITORPC_SERVIZI_URL")
        If String.IsNullOrWhiteSpace(base) Then Return url
        Dim originale As New Uri(url)
        Return base.Trim().TrimEnd("/"c) & "/" & originale.Host & originale.PathAndQuery
    End Function

    ''' <summary>
    ''' Consegna un indirizzo (pagina web, mailto:) o un file al programma di apertura del sistema.
    ''' On Windows, Process.Start hands it to the shell. Mono's Process.Start only looks for an
    ''' executable of that name, so on Unix xdg-open gets it, as a single argument.
    ''' </summary>
    Public Sub ApriEsterno(destinazione As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", """" & destinazione & """")
        Else
            Process.Start(destinazione)
        End If
    End Sub

End Module
